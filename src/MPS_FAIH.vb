' Handles the UI events of a form whose header is stored in @SJ_MMSFAIH and whose lines, shown in
' matrix Mat1, are stored in @SJ_MMSFAIH1. ItemEvent routes clicks, choose-from-list picks and
' combo changes. Its Approve branch turns every line into SQL and runs it as one transaction that
' adjusts quantities on the linked @SJ_MMSDSPH record, may insert @SJ_MMSREFB records, and sets
' the header status to Y. MenuEvent and the private helpers add and trim matrix rows, and they
' reset the form through Set_FormData, which MenuEvent_FormCreate also calls when it opens the
' form. The DataLoad branch records a child selection form in Form_ModuleHas. While that entry
' exists, events on this form are cancelled and the child is brought forward.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports System.IO
Imports System.Reflection
Namespace MMS
''' <summary>
''' Overrides the ItemEvent and MenuEvent handlers of MMS.BaseForm for this one form layout, and
''' adds its own row and form-opening helpers.
''' </summary>
Public Class MPS_FAIH
    Inherits MMS.BaseForm
    ''' <summary>
    ''' Runs for each item event on the form, both before the platform acts (pVal.BeforeAction True)
    ''' and after it. Setting BubbleEvent to False in the before pass cancels the platform's own
    ''' handling. Any exception raised inside the Select is caught at the end and shown in the
    ''' status bar rather than rethrown.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSql As String = ""
        Dim sModual As String = ""
        Dim sDoc As String = ""
        Dim sMenuUID As String = ""
        ' oForm starts as the form that raised the event, but several branches reassign it to a
        ' form they have just opened. Code after such a reassignment in the same branch works on
        ' the new form.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' A recorded child selection form blocks this one: the event is cancelled and the child is
        ' selected. Nothing exits here, so the Select below still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        Try

            Select Case pVal.EventType
                ' After a resize of a visible form, RECT is stretched so that it encloses Mat1
                ' with a 5 px margin on the right and a 10 px margin at the bottom. For example,
                ' with RECT.Left 10, Mat1.Left 20 and Mat1.Width 500, the width becomes 20 - 10 +
                ' 500 + 5 = 515. RECT then ends at 525, which is 5 px past Mat1's right edge at
                ' 520.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' In the before pass of button 1 in add or update mode, WL_XL is clicked
                        ' before the platform goes on with the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_UPDATE_MODE Or oForm.Mode = BoFormMode.fm_ADD_MODE) Then
                            If (oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then

                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            End If
                        ElseIf pVal.ItemUID = "Mat1" Then
                            ' Cells in the RTCode, RTName, OPCode and OPName columns can only be
                            ' clicked on lines whose HandType is Z; on any other line the click is
                            ' cancelled. Matrix rows are 1-based and data source records are
                            ' 0-based, so clicking row 3 reads record 2.
                            Dim oMatrix1 As Matrix = oForm.Items.Item("Mat1").Specific
                            Dim oDBSource1 As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSFAIH1")
                            If oMatrix1.VisualRowCount > 0 Then
                                If pVal.Row > 0 Then
                                    If Not Trim(oDBSource1.GetValue("U_HandType", pVal.Row - 1)) = "Z" Then
                                        If pVal.ColUID = "RTCode" Or pVal.ColUID = "RTName" Or pVal.ColUID = "OPCode" Or pVal.ColUID = "OPName" Then
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Approve is handled in the after pass, so the button's own action has
                        ' already happened when this runs.
                        If pVal.ItemUID = "Approve" Then
                            ' OK mode means the form has no unsaved edits. The SQL below is built
                            ' from the data sources, so they must match what is stored.
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim NextSQL2 As String = "("
                            Dim HandStockQty As Double = 0
                            Dim FaiQty As Double = 0
                            Dim NextSQL As String = ""
                            Dim NextSQL_SCRAP As String = ""
                            Dim NextSQL_Fee As String = ""
                            Dim StrSQL As String = ""

                            Dim oDBSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSFAIH")

                            ' A header status of Y means the batch below has already run. Stopping
                            ' here keeps the quantity changes from being applied a second time.
                            If Trim(oDBSource.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("单据已确认,停止操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific

                            Dim WODoc As String = Trim(oDBSource.GetValue("U_WODoc", 0))
                            Dim Key As String = Trim(oDBSource.GetValue("DocEntry", 0))
                            Dim RTCode As String = Trim(oDBSource.GetValue("U_RTCode", 0))
                            Dim OPCode As String = Trim(oDBSource.GetValue("U_OPCode", 0))
                            ' Single quotes are doubled so the value can sit inside a SQL string
                            ' literal in the statements built below.
                            Dim DSPHDoc As String = Replace(Trim(oDBSource.GetValue("U_SGDoc", 0)), "'", "''")
                            FaiQty = oDBSource.GetValue("U_NFaiQty", 0) ''处理数量

                            Dim oDBSource1 As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSFAIH1")
                            ' Same quoting for the header key, which each statement uses to find
                            ' this document and its lines.
                            Dim FAIHKey As String = Replace(Trim(oDBSource.GetValue("DocEntry", 0)), "'", "''")

                            ' Every line is validated before any SQL is built, so a bad line stops
                            ' the approval with nothing written. The cursor is put in the
                            ' offending cell; record i is matrix row i + 1.
                            For i As Integer = 0 To oDBSource1.Size - 1
                                ' GetValue returns text, which is compared here with the number 0.
                                If oDBSource1.GetValue("U_HandQty", i) = 0 Then
                                    SboApplication.SetStatusBarMessage("处理数量不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oMatrix.Columns.Item("HandQty").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                If Trim(oDBSource1.GetValue("U_HandType", i)) = "" Then
                                    SboApplication.SetStatusBarMessage("请选择处理方式!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oMatrix.Columns.Item("HandType").Cells.Item(i + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Next

                            ' The quantity loop below only appends SQL text; nothing reaches the
                            ' database until the batch is assembled and sent after the loop.
                            SboApplication.SetStatusBarMessage("开始确认!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Dim Modifyhash As New Hashtable
                            ' Each line adds statements that act on the @SJ_MMSDSPH record whose
                            ' DocEntry is DSPHDoc. A Z line with HandQty 3 and NSumTime 1.5, on a
                            ' record holding FeeQty 10, RepaQty 0, FaiQty 5 and SumTime 2, leaves
                            ' FeeQty 7, RepaQty 3, FaiQty 2 and SumTime 3.5.
                            For i As Integer = 0 To oDBSource1.Size - 1

                                ' Z lines move HandQty from FeeQty to RepaQty and queue an
                                ' @SJ_MMSREFB insert. B lines add HandQty to ScrQty. P lines add
                                ' HandQty to QuaQty. For P lines, the @SJ_MMSFBAK1 line and the
                                ' @SJ_MMSPRFB rows reached through the line's @SJ_MMSQCLS document
                                ' also get HandQty added to U_crQty2 and subtracted from U_FaiQty.
                                ' Any other HandType value gets only the two common updates after
                                ' this block.
                                If Trim(oDBSource1.GetValue("U_HandType", i)) = "Z" Then

                                    NextSQL += vbLf & " Update [@SJ_MMSDSPH] set U_FeeQty = Isnull(U_FeeQty,0) - " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & ",U_RepaQty = Isnull(U_RepaQty,0) + " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " WHERE DocEntry   = '" & DSPHDoc & "'"

                                    ' Builds a new @SJ_MMSREFB record for this Z line. @DocEntry
                                    ' is the table's highest DocEntry plus one, and it is used as
                                    ' DocNum as well. The record is filled by joining back from
                                    ' this FAIH line through @SJ_MMSQCLS to the @SJ_MMSFBAK1 line,
                                    ' with CNFeeQty and CFaiQty lowered by HandQty. The nnm1 and
                                    ' onnm counters for SJ_REFB are then set to @DocEntry + 1.
                                    ' These inserts are kept in their own string so they run after
                                    ' all @SJ_MMSDSPH updates.
                                    NextSQL_Fee += "

                                                set @DocEntry = (select isnull(MAX(isnull(t0.DocEntry,0)),0) + 1 from [@SJ_MMSREFB] t0)

                                                insert into [@SJ_MMSREFB]
			                                                ([DocEntry],[DocNum],[Period],[Instance],[Series],[Handwrtten], 
				                                                [Canceled],[Object],[LogInst],[UserSign],[Transfered],[Status], 
				                                                [CreateDate],[CreateTime],
				                                                [updateDate],[updateTime],[Datasource],
				                                                U_RWDoc,U_RWLine,[U_SGDoc],U_WODoc,U_RTCode,U_OPCode,U_Status,U_DocUser,U_DocDate,
				                                                U_NFeeQty,U_CNFeeQty,U_IsCheck,U_CheckQty,U_CCheckQty,U_QuaQty,U_CQuaQty,
				                                                U_FaiQty,U_CFaiQty,U_ScrQty,U_CScrQty
				                                                ) 
                                                select @DocEntry,@DocEntry,MonTH(GETDATE()),0,0,'N',
		                                                'N','SJ_REFB',NULL,1,'N','O',
		                                                convert(nvarchar(10),GETDATE(),23),replace(convert(varchar(5),getdate() ,108),':','' ), 
		                                                convert(nvarchar(10),GETDATE(),23),replace(convert(varchar(5),getdate() ,108),':','' ),'I', 
		                                                t2.U_RWDoc,t2.U_RWLineId,t0.U_SGDoc,t3.U_WODoc,t3.U_RTCode,t3.U_OPCode,'',t0.U_User,GETDATE(),
		                                                t4.U_NFeeQty,isnull(t4.U_NFeeQty,0)-" & CDbl(oDBSource1.GetValue("U_HandQty", i)) & ",t2.U_IsCheck,t4.U_CheckQty,t4.U_CheckQty,t4.U_QuaQty,t4.U_QuaQty,
		                                                t4.U_FaiQty,isnull(t4.U_FaiQty,0)-" & CDbl(oDBSource1.GetValue("U_HandQty", i)) & ",t4.U_ScrQty,t4.U_ScrQty
                                                from [@SJ_MMSFAIH] t0
	                                                inner join [@SJ_MMSFAIH1] T1 ON t0.DocEntry = t1.DocEntry
	                                                inner join [@SJ_MMSQCLS] t2 on t2.DocEntry = t1.U_QCLSDoc
	                                                inner join [@SJ_MMSDSPH] t3 on t3.DocEntry = t0.U_SGDoc
	                                                inner join [@SJ_MMSFBAK1] t4 on t4.DocEntry = t2.U_RWDoc and t4.LineId = t2.U_RWLineId
                                                where t0.DocEntry = '" & FAIHKey & "' 
	                                                and t1.U_HandType = 'Z' and t1.LineId = " & CInt(Trim(oDBSource1.GetValue("LineId", i))) & "
                                                update nnm1 set nextnumber =  @DocEntry + 1 where objectcode = 'SJ_REFB'
                                                update onnm set autokey = @DocEntry + 1 where objectcode = 'SJ_REFB'"

                                ElseIf Trim(oDBSource1.GetValue("U_HandType", i)) = "B" Then

                                    '********20160325 start ******************
                                    NextSQL += vbLf & " Update [@SJ_MMSDSPH] set U_ScrQty = Isnull(U_ScrQty,0) + " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " WHERE DocEntry   = '" & DSPHDoc & "'"
                                    '********20160325 en ******************

                                ElseIf Trim(oDBSource1.GetValue("U_HandType", i)) = "P" Then

                                    '********20160325 start ******************
                                    NextSQL += vbLf & " Update [@SJ_MMSDSPH] set U_QuaQty = Isnull(U_QuaQty,0) + " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " WHERE DocEntry   = '" & DSPHDoc & "'" & vbLf & "  update t4 set t4.U_crQty2 = isnull(t4.U_crQty2,0) + " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & ", t4.U_FaiQty = isnull(t4.U_FaiQty,0) - " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " 
                                            from [@SJ_MMSFAIH] t0
	                                            inner join [@SJ_MMSFAIH1] T1 ON t0.DocEntry = t1.DocEntry
	                                            inner join [@SJ_MMSQCLS] t2 on t2.DocEntry = t1.U_QCLSDoc
	                                            inner join [@SJ_MMSDSPH] t3 on t3.DocEntry = t0.U_SGDoc
	                                            inner join [@SJ_MMSFBAK1] t4 on t4.DocEntry = t2.U_RWDoc and t4.LineId = t2.U_RWLineId
                                            where t0.DocEntry = '" & FAIHKey & "' 
	                                            and t1.U_HandType = 'P' and t1.LineId = " & CInt(Trim(oDBSource1.GetValue("LineId", i))) & "

                                            update t4 set t4.U_crQty2 = isnull(t4.U_crQty2,0) + " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & ", t4.U_FaiQty = isnull(t4.U_FaiQty,0) - " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " 
                                            from [@SJ_MMSFAIH] t0
	                                            inner join [@SJ_MMSFAIH1] T1 ON t0.DocEntry = t1.DocEntry
	                                            inner join [@SJ_MMSQCLS] t2 on t2.DocEntry = t1.U_QCLSDoc
	                                            inner join [@SJ_MMSDSPH] t3 on t3.DocEntry = t0.U_SGDoc
	                                            inner join [@SJ_MMSPRFB] t4 on t4.U_ToFBAKDoc = t2.U_RWDoc  
                                            where t0.DocEntry = '" & FAIHKey & "'
	                                            and t1.U_HandType = 'P' and t1.LineId = " & CInt(Trim(oDBSource1.GetValue("LineId", i))) & " "
                                    '********20160325 en ******************

                                End If

                                ' Applied to every line whatever its HandType: the handled
                                ' quantity leaves FaiQty on the @SJ_MMSDSPH record.
                                NextSQL += vbLf & " Update [@SJ_MMSDSPH] set U_FaiQty = Isnull(U_FaiQty,0) - " & CDbl(oDBSource1.GetValue("U_HandQty", i)) & " WHERE DocEntry   = '" & DSPHDoc & "'"
                                ' The line's NSumTime, filled in by the HandType combo handler, is
                                ' added to the record's SumTime.
                                NextSQL += vbLf & " Update [@SJ_MMSDSPH] set U_SumTime = Isnull(U_SumTime,0) + " & CDbl(oDBSource1.GetValue("U_NSumTime", i)) & " WHERE DocEntry   = '" & DSPHDoc & "'"

                            Next

                            ' Wraps everything in one transaction with xact_abort on, so a runtime
                            ' error in any statement rolls back all of them. Order inside the
                            ' batch: the @SJ_MMSDSPH updates, then the REFB inserts (each
                            ' reassigns the single @DocEntry declared at the top), then the header
                            ' status Y, then commit.
                            StrSQL = "set xact_abort on" & vbLf & "begin tran" & vbLf & "declare @DocEntry as nvarchar(30)" & vbLf & NextSQL & vbLf & vbCr & NextSQL_Fee & vbLf & " Update [@SJ_MMSFAIH] set U_Status = 'Y' WHERE DocEntry = '" & FAIHKey & "'" & vbLf & "commit tran" & vbLf & "set xact_abort off"
                            ' If this call throws, the catch at the end of ItemEvent shows the
                            ' error and the form steps below are skipped.
                            If StrSQL <> "" Then PublicClass.PublicFun.RecordSet(StrSQL, Connection, "")


                            ' By this point the SQL has already been sent and has stored Y together
                            ' with the quantities. Setting U_Status and pressing 1 in update mode
                            ' keeps the form in step, and the stored Y is what the check above
                            ' tests on the next attempt.
                            oDBSource.SetValue("U_Status", 0, "Y")

                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' WL_XL is clicked again once the save has run, as it is on every add
                            ' or update save.
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            ' Disabling Mat1 keeps the approved lines from being edited on screen.
                            oForm.Items.Item("Mat1").Enabled = False

                            SboApplication.SetStatusBarMessage("反馈确认完毕！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        ElseIf pVal.ItemUID = "DataLoad" Then
                            ' Loading lines is only offered on a new document. Since this is the
                            ' after pass, no event is cancelled.
                            If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            ' Opens the selection form from the embedded resource; from here on,
                            ' oForm refers to that child form.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工序不良品处理_选择.xml"), FormCount, sTitleKeyName)
                            ' Registers the link both ways: parent to child, which the check at
                            ' the top of ItemEvent reads, and child to parent.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            Try
                                ' Click errors are swallowed, so the child still opens if CheckDoc
                                ' cannot be clicked.
                                oForm.Items.Item("CheckDoc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception

                            End Try

                        ElseIf pVal.ItemUID = "F1" Then
                            ' Switches the visible pane; Set_FormData also clicks F1 so that pane
                            ' 1 shows after a reset.
                            oForm.PaneLevel = 1

                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2

                        ElseIf pVal.ItemUID = "LSGDoc" Then
                            ' Link button: looks up the DocNum of the @SJ_MMSDSPH record whose
                            ' DocEntry is in SGDoc. If one exists, FormCreate_NC opens that form
                            ' and searches for the number. If nothing is found, no form opens.
                            sSql = " select DocNum from [@SJ_MMSDSPH] where DocEntry = '" & Replace(oForm.Items.Item("SGDoc").Specific.string, "'", "''") & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                FormCreate_NC(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产施工单.xml"), RecordSet(0)(0), FormCount, sTitleKeyName)
                            End If

                        ElseIf pVal.ItemUID = "LRTCode" And pVal.BeforeAction = False Then
                            ' Each of these link buttons first checks that the code typed in the
                            ' field exists in its master table, then opens the master-data form on
                            ' that code. An unknown or empty code opens nothing.
                            sSql = " select Code from [@SJ_MMSROUM] where Code = '" & Replace(oForm.Items.Item("RTCode").Specific.string, "'", "''") & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = PublicClass.PublicFun.FormCreate_MasterUDO(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工艺设置.xml"), RecordSet(0)(0), FormCount, "RTCode", sTitleKeyName)
                                oForm.Visible = True
                            End If

                        ElseIf pVal.ItemUID = "LOPCode" And pVal.BeforeAction = False Then
                            sSql = " select Code from [@SJ_MMSOPRE] where Code = '" & Replace(oForm.Items.Item("OPCode").Specific.string, "'", "''") & "'"
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = PublicClass.PublicFun.FormCreate_MasterUDO(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", sTitleKeyName)
                                ' Shows the first tab of the operation form before it becomes
                                ' visible.
                                oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If

                        ElseIf pVal.ItemUID = "LWCenter" And pVal.BeforeAction = False Then
                            sSql = " select Code from [@SJ_MMSRETM] where Code = '" & Replace(oForm.Items.Item("WCenter").Specific.string, "'", "''") & "'  "
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = PublicClass.PublicFun.FormCreate_MasterUDO(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工作中心及日历.xml"), RecordSet(0)(0), FormCount, "WCCode", sTitleKeyName)
                                ' Clicks hl1 on the work-centre form before it becomes visible.
                                oForm.Items.Item("hl1").Click(BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If

                        ElseIf pVal.ItemUID = "LDeptCode" And pVal.BeforeAction = False Then
                            ' Department link: same pattern, keyed on DeptCode and opening the
                            ' form on its WorkCode field.
                            sSql = " select Code from [@SJ_MMSPROM] where Code = '" & Replace(oForm.Items.Item("DeptCode").Specific.string, "'", "''") & "'  "
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = PublicClass.PublicFun.FormCreate_MasterUDO(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.车间主数据.xml"), RecordSet(0)(0), FormCount, "WorkCode", sTitleKeyName)
                                oForm.Visible = True
                            End If

                        End If
                    End If
                ' After a pick in a Mat1 column, the chosen record's values are written into the
                ' row. Each cell write has its own Try, so a value that cannot be read or set
                ' skips just that cell. The WhsCode and WhsName columns fill the same pair, and so
                ' do the OPCode and OPName columns. A pick in RTCode fills RTCode and RTName.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    oForm = SboApplication.Forms.Item(FormUID)
                    Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "WhsCode" Then
                                Try
                                    ' Get_CHOOSE_FROM_LIST_Value is asked for the named field at
                                    ' index 0 of the pick.
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "WhsCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "WhsName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0))
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "WhsName" Then
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "WhsCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "WhsName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsName", 0))
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "OPName" Then
                                Try
                                    ' Operations are picked by Code and Name, which go into OPCode
                                    ' and OPName.
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "OPCode" Then
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "RTCode" Then
                                Try
                                    ' Routings also come back as Code and Name, which fill RTCode
                                    ' and RTName.
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "RTCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.SetCellWithoutValidation(pVal.Row, "RTName", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                                Catch ex As Exception

                                End Try
                            End If
                            ' Moves a form in OK mode into update mode so the picked values can be
                            ' saved with button 1.
                            If oForm.Mode = BoFormMode.fm_OK_MODE Then oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                ' In the after pass of a Mat1 combo change, a new HandType clears the routing,
                ' operation and memo cells and may recompute NSumTime for that row.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    oForm = SboApplication.Forms.Item(FormUID)
                    Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.ItemUID = "Mat1" Then
                        Dim oDBSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSFAIH1")
                        If pVal.BeforeAction = False Then
                            ' ItemChanged skips the reset when the same value is chosen again, so
                            ' filled cells are kept.
                            If pVal.ColUID = "HandType" And pVal.ItemChanged Then
                                oMatrix.SetCellWithoutValidation(pVal.Row, "RTCode", "")
                                oMatrix.SetCellWithoutValidation(pVal.Row, "RTName", "")
                                oMatrix.SetCellWithoutValidation(pVal.Row, "OPCode", "")
                                oMatrix.SetCellWithoutValidation(pVal.Row, "OPName", "")
                                oMatrix.SetCellWithoutValidation(pVal.Row, "Memo", "")
                                ' Flushing first lets the data source read below see the HandType
                                ' just chosen rather than the old one.
                                oMatrix.FlushToDataSource()
                                ' NSumTime is recomputed when the new type is P, or for every type
                                ' when FirsttestFeedback is False. Otherwise the cleared row keeps
                                ' its previous NSumTime.
                                If Trim(oDBSource.GetValue("U_HandType", pVal.Row - 1)) = "P" OrElse FirsttestFeedback = False Then
                                    ' Reads the planning figures of the @SJ_MMSDSPH record named
                                    ' in SGDoc, with nulls turned into 0 or an empty string. The
                                    ' preparation time is always 0.
                                    sSql = "select t0.DocEntry as [施工单] 
		,isnull(t0.U_SQty,0) as [计划数量] 
		,isnull(t0.U_BaseTime,0) as [标准单件工时] 
		,0 as [准备时间] 
		,isnull(t0.U_Shift,'') as [班组代码] 
		,isnull(t0.U_RTCode,'') as [工艺代码] 
		,isnull(t0.U_OPOrder,'') as [工序号] 
		,isnull(t0.U_OPCode,'') as [工序代码] 
		,isnull(t0.U_DODCode,'') as [难度等级] 
		,isnull(t0.U_ItemArea,0) as [产品面积]  
from [@sj_mmsdsph] t0  
where t0.DocEntry = '" & Replace(Trim(oForm.Items.Item("SGDoc").Specific.String), "'", "''") & "'"

                                    Dim ss As DataRow() = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                    If ss.Length > 0 Then
                                        Dim doc As String = Trim(oForm.Items.Item("PLDoc").Specific.String)
                                        ' Passes the plan quantity, this row's HandQty, the
                                        ' standard unit time, the preparation time, PLDoc, SGDoc,
                                        ' shift, routing, operation order, operation code,
                                        ' difficulty and area, in that order. Text arguments are
                                        ' quoted with single quotes doubled; the operation order
                                        ' is inserted unquoted. With plan quantity 100, HandQty 4
                                        ' and unit time 0.5, the call starts EXEC SJ_MMS_SumTime
                                        ' 100,4,0.5,0,.
                                        sSql = "EXEC SJ_MMS_SumTime " & CDbl(ss(0)("计划数量")) & "," &
                                                                        CDbl(oDBSource.GetValue("U_HandQty", pVal.Row - 1)) & "," &
                                                                        CDbl(ss(0)("标准单件工时")) & "," &
                                                                        CDbl(ss(0)("准备时间")) & ",'" & Replace(doc, "'", "''") & "','" & Replace(Trim(oForm.Items.Item("SGDoc").Specific.String), "'", "''") & "','" & Replace(Trim(ss(0)("班组代码")), "'", "''") & "','" & Replace(Trim(ss(0)("工艺代码")), "'", "''") & "'," & Trim(ss(0)("工序号")) & ",'" & Replace(Trim(ss(0)("工序代码")), "'", "''") & "','" & Replace(Trim(ss(0)("难度等级")), "'", "''") & "'," & CDbl(ss(0)("产品面积")) & ""

                                        ss = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                        If ss.Length > 0 Then
                                            ' The first column of the procedure's first row
                                            ' becomes the row's NSumTime; no row gives 0.
                                            oMatrix.SetCellWithoutValidation(pVal.Row, "NSumTime", ss(0)(0))
                                        Else
                                            oMatrix.SetCellWithoutValidation(pVal.Row, "NSumTime", 0)
                                        End If

                                    Else
                                        ' No @SJ_MMSDSPH record for SGDoc gives 0 as well.
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "NSumTime", 0)
                                    End If
                                End If
                            End If
                            ' Runs on every after-pass combo change in Mat1, so the data source
                            ' also holds the cleared cells and the new NSumTime that the Approve
                            ' branch reads.
                            oMatrix.FlushToDataSource()
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace, not just the message.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Acts on the active form. Menu 1292 appends a row, 1293 asks before deleting one, and 1282,
    ''' 1281 and 1288 to 1291 switch which of menus 1282 and 1281 are enabled.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            '//菜单Add_ROWS  ADD
            oForm = SboApplication.Forms.ActiveForm()
            ' HandQty is the key column; a row is added only if the last row's HandQty text is not
            ' 0.
            U_Menu_Add_MatrixRow("@SJ_MMSFAIH1", "Mat1", oForm, "HandQty")

        ElseIf pVal.MenuUID = "1293" Then
            '//菜单Del_ROWS  REMOVE
            oForm = SboApplication.Forms.ActiveForm()
            ' In the before pass, declining the prompt cancels the delete. Accepting it outside
            ' add mode marks the form as changed so the removal can be saved.
            If pVal.BeforeAction = True Then
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                Else '//不删除
                    BubbleEvent = False
                    Exit Sub
                End If
            Else
                ' In the after pass the platform has removed the row; trailing records with
                ' U_HandQty 0 are then trimmed and a blank row is kept at the end.
                Menu_Del_MatRow("@SJ_MMSFAIH1", "Mat1", oForm, "U_HandQty", 0, "", "")
            End If

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' Freezing the form avoids redraws while Set_FormData clears the matrix and refills
            ' the header fields.
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            Set_FormData(oForm)
            oForm.Freeze(False)
        ElseIf (pVal.MenuUID = "1281" And pVal.BeforeAction = False) Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291" And pVal.BeforeAction = False) Then '//下
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        End If
    End Sub

    ''' <summary>
    ''' In the before pass, opens the form from the embedded resource named in docFormXml. Super
    ''' users get a fresh form through Set_FormData. Other users are checked against the right
    ''' stored for MPS_DSPH: F gives all modes and a fresh form. Any other value leaves the form in
    ''' OK mode, view-only, with 4 added to the supported-mode flags.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As XmlDocument = New XmlDocument
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_DSPH", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Resets a form for a new entry: empties Mat1, sets report type A021, and writes sSysUserName
    ''' into User and 0 into Date through Set_ItemValue, with WL_XL as the last argument. It then
    ''' clicks F1 to show pane 1. Called when the form opens and after menu 1282.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
        oMatrix.Clear()
        oForm.ReportType = "A021"
        PublicClass.PublicFun.Set_ItemValue("User", oForm, sSysUserName, "WL_XL")
        PublicClass.PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
    End Sub

    '删除空行
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Integer = 0, Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        ' Removes records from the end while their key column equals sKeyValue, but never the last
        ' remaining record, then reloads. For example, HandQty values 5, 0, 0, 0 shrink to just 5;
        ' the final check then inserts a blank record, leaving two rows: 5 and blank.
        Dim oDBSource As DBDataSource = oForm.DataSources.DBDataSources.Item(DBSName)
        Dim oMatrix As Matrix = oForm.Items.Item(sMatrixID).Specific
        oMatrix.FlushToDataSource()
        If oDBSource.Size > 1 Then
            ' The loop body runs at least once, so the If guards the first pass when the last
            ' record does not match.
            Do
                If oDBSource.GetValue(sKeyCode, oDBSource.Size - 1) = sKeyValue Then
                    oDBSource.RemoveRecord(oDBSource.Size - 1)
                End If
            Loop Until oDBSource.Size = 1 Or Not oDBSource.GetValue(sKeyCode, oDBSource.Size - 1) = sKeyValue
        End If
        oMatrix.LoadFromDataSource()
        ' An emptied matrix gets one new row so the user can still type.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1, -1)
            oMatrix.FlushToDataSource()
        Else
            ' A new record is appended only when the last record's key is neither blank nor
            ' numerically equal to sKeyValue, so at most one trailing blank row is kept.
            If Not (Trim(oDBSource.GetValue(sKeyCode, oDBSource.Size - 1)) = "" OrElse Val(oDBSource.GetValue(sKeyCode, oDBSource.Size - 1)) = sKeyValue) Then
                oDBSource.InsertRecord(oDBSource.Size)
            End If
        End If
        oMatrix.LoadFromDataSource()
        If Not oForm.Mode = BoFormMode.fm_ADD_MODE Then oForm.Mode = BoFormMode.fm_UPDATE_MODE
    End Sub

    '添加行
    Private Sub U_Menu_Add_MatrixRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Integer = 0)
        ' Adds a record only when the key cell of the last matrix row (row number equals record
        ' count) differs from sKeyValue, so repeated add requests do not stack empty rows. For
        ' example, with 3 records and row 3 showing HandQty 2, record 4 is inserted, loaded, and
        ' its key cell gets the focus.
        Dim oDBSource As DBDataSource = oForm.DataSources.DBDataSources.Item(DBSName)
        Dim oMatrix As Matrix = oForm.Items.Item(sMatrixID).Specific
        oMatrix.FlushToDataSource()
        If oMatrix.Columns.Item(sKeyCode).Cells.Item(oDBSource.Size).Specific.string <> sKeyValue Then
            oDBSource.InsertRecord(oDBSource.Size)
            With oMatrix
                .LoadFromDataSource()
                .Columns.Item(sKeyCode).Cells.Item(oDBSource.Size).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Removes every record whose sKeyCode column equals sKeyValue. When sKeyCode2 is non-zero, it
    ''' is used as a second column and a record is removed only if that column also equals
    ''' sKeyValue2.
    ''' </summary>
    Public Shared Sub U_Menu_Del_MatErrRow(ByVal sMatridID As String, ByVal sTableID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Integer = 0, Optional ByVal sKeyCode2 As Integer = 0, Optional ByVal sKeyValue2 As Integer = 0)
        Dim oMatrix As Matrix = oForm.Items.Item(sMatridID).Specific
        Dim oDBSource As DBDataSource = oForm.DataSources.DBDataSources.Item(sTableID)
        oMatrix.FlushToDataSource()
        If Not oDBSource.Size < 0 Then
            ' Walking from the last record down means each removal only shifts records already
            ' visited.
            For index As Integer = oDBSource.Size - 1 To 0 Step -1
                If oDBSource.GetValue(sKeyCode, index) = sKeyValue Then
                    If sKeyCode2 <> 0 Then
                        If oDBSource.GetValue(sKeyCode2, index) = sKeyValue2 Then
                            '//删除子表行
                            oDBSource.RemoveRecord(index)
                        End If
                    ElseIf sKeyCode2 = 0 Then
                        '//删除子表行
                        oDBSource.RemoveRecord(index)
                    End If
                End If
            Next
        End If
        oMatrix.LoadFromDataSource()
        ' Leaves one empty row when every record was removed.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1, -1)
        End If
    End Sub

    '基于UDO建立FORM,UDO存在单号
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocNum")
        ' Opens a form from an XML stream and searches it for one document. The form uid in the
        ' XML gets _FormCount appended, so uid U with FormCount 7 becomes U_7, and the caller's
        ' counter, passed ByRef, becomes 8. This keeps repeated opens from colliding.
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim xmlStr, sFormUID As String
        Dim objStream As System.IO.StreamReader
        objStream = New System.IO.StreamReader(FileStream)
        xmlStr = objStream.ReadToEnd()
        objStream.Close()
        xmlDoc.LoadXml(xmlStr)
        sFormUID = xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sFormUID
        FormCount += 1
        ' LoadBatchActions creates the form from the edited XML; it is then fetched by the uid set
        ' above.
        SBO_Application.LoadBatchActions(xmlDoc.InnerXml)
        oForm = SBO_Application.Forms.Item(sFormUID)
        oForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sFormUID Then
            End If
        End If
        ' In find mode, setting sItemUID (DocNum by default) to sDoc and clicking button 1 runs
        ' the search. The field is enabled only for that step and disabled afterwards, so the
        ' number shown cannot be edited.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        ' The form stays frozen and hidden until the search has filled it, then it is shown.
        oForm.Freeze(False)
        oForm.Visible = True
    End Sub

End Class
End Namespace
