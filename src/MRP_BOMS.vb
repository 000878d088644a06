' Drives a BOM option-selection form in an SAP Business One add-in, all through ItemEvent.
' Clicking a parent row in Grid1 fills Grid2 with its components from SJ_MMSBOMSet mode C.
' Double-clicking a component opens a child form built from an embedded XML resource and filled by
' mode D. The Update button rewrites the saved selections in SJ_MMSBOMC1 for the form's DocEntry.
' The labels LPrd, LSType and LLine remember the last Grid1 row clicked, so a Grid1 click has to
' come before the Grid2 and Update actions. On close, the overall selection state is written back
' to one matrix row of the form linked through Module_FormModuleHas2.
Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM

Namespace MMS
''' <summary>
''' Event handler derived from BaseForm. ItemEvent holds all the logic, and MenuEvent is left empty.
''' </summary>
Public Class MRP_BOMS
    Inherits BaseForm
    ''' <summary>
    ''' Public and Shared, so there is one value for every instance and it is visible to other
    ''' classes. Here it is only written, with the Grid2 row that opened the child form.
    ''' </summary>
    Public Shared iSRow As Integer
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' The form is resolved before the modal check so every branch below works on the form that
        ' raised the event.
        Dim oForm As SAPbouiCOM.Form = MMS.GlobalObject.SboApplication.Forms.Item(FormUID)
        ' When a child form opened from here is still registered in Form_ModuleHas, every event on
        ' this form is cancelled and focus moves to the child. This makes the child behave modally
        ' until its mapping is removed.
        If MMS.GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            MMS.GlobalObject.SboApplication.Forms.Item(MMS.GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString()).Select()
            Exit Sub
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Runs only after the double-click is processed and only on the 物料代码 column of
                    ' Grid2.
                    If (pVal.ItemUID = "Grid2" And pVal.ColUID = "物料代码" And pVal.BeforeAction = False) Then
                        Dim sSQL, sLPrd, sVer As String
                        Dim srset As System.Data.DataRow()
                        sLPrd = oForm.Items.Item("LPrd").Specific.Caption
                        sVer = oForm.Items.Item("Ver").Specific.string
                        ' Looks up the header DocEntry of the BOM whose product is the LPrd
                        ' caption (set by the last Grid1 click) and whose BOM code is the Ver
                        ' field.
                        sSQL = " select DocEntry from [@SJ_MMSBOMC] where U_PrdCode = '" & SqlText(sLPrd) & "' and U_BOMCode = '" & SqlText(sVer) & "' "
                        srset = PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                        Dim oGrid As SAPbouiCOM.Grid
                        oGrid = oForm.Items.Item("Grid2").Specific
                        If srset.Length > 0 Then
                            ' Reads the U_BOMS flag of the double-clicked component on that BOM.
                            ' "Y" cancels the event with a status message, so no child form opens
                            ' for that component.
                            sSQL = " select isnull(U_BOMS,'') from [@SJ_MMSBOMC1] where DocEntry = '" & SqlText(srset(0)(0)) & "' and U_ItemCode = '" & SqlText(oGrid.DataTable.GetValue("物料代码", pVal.Row)) & "' "
                            srset = PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                            If srset(0)(0) = "Y" Then
                                MMS.GlobalObject.SboApplication.SetStatusBarMessage("当前物料不可被更新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' The child is created from the embedded resource, then the pair is
                        ' recorded both ways. The parent-to-child entry triggers the modal check
                        ' at the top of this method, and the child-to-parent entry is keyed by the
                        ' child's UniqueID.
                        oForm = PublicClass.PublicFun.FormCreate(MMS.GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.更新物料选择.xml"), MMS.GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                        ' Add throws if this form is already registered, but the modal check at
                        ' the top cancels events while a child is registered.
                        MMS.GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        MMS.GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                        ' Mode D is called with only the item code and empty version and DocEntry.
                        ' The same SQL text runs twice: once through Get_DataRow to test for rows,
                        ' and again into the child's DataTable for display.
                        sSQL = "exec SJ_MMSBOMSet '" & SqlText(oGrid.DataTable.GetValue("物料代码", pVal.Row)) & "','','D',''"
                        srset = PublicClass.PublicFun.Get_DataRow(sSQL, MMS.GlobalObject.Connection, "")
                        Try
                            If srset.Length > 0 Then
                                oForm.Freeze(True)
                                ' Remembers which Grid2 row the child form was opened for.
                                iSRow = pVal.Row
                                oGrid = oForm.Items.Item("Grid").Specific
                                oForm.DataSources.DataTables.Item("DataTable")
                                ' Data table 0 is filled and then bound by name as "DataTable".
                                ' The columns exist only after the query, which is why they are
                                ' configured by index afterwards.
                                oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                                ' Column 0 becomes a checkbox and column 1 links to object type 4.
                                ' Columns 0 to 2 are all read-only, so the child grid can be
                                ' viewed and sorted but not edited here.
                                oGrid.Columns.Item(0).Type = BoGridColumnType.gct_CheckBox
                                CObj(oGrid.Columns.Item(1)).LinkedObjectType = "4"
                                oGrid.Columns.Item(0).Editable = False
                                oGrid.Columns.Item(1).Editable = False
                                oGrid.Columns.Item(2).Editable = False
                                oGrid.Columns.Item(1).TitleObject.Sortable = True
                                oGrid.Columns.Item(2).TitleObject.Sortable = True
                                oForm.Freeze(False)
                            Else
                                ' With no rows the child form still stays open and registered, so
                                ' this form remains blocked until the child goes away.
                                MMS.GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' No BeforeAction test, so this runs in both the before and after passes.
                    ' Cancelling matters only in the before pass, where it stops the checkbox from
                    ' changing.
                    If (pVal.ItemUID = "Grid2" And pVal.ColUID = "选择") Then
                        Dim sSQL, sLPrd, sVer As String
                        Dim srset As System.Data.DataRow()
                        sLPrd = oForm.Items.Item("LPrd").Specific.Caption
                        sVer = oForm.Items.Item("Ver").Specific.string
                        sSQL = " select DocEntry from [@SJ_MMSBOMC] where U_PrdCode = '" & SqlText(sLPrd) & "' and U_BOMCode = '" & SqlText(sVer) & "' "
                        srset = PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                        If srset.Length > 0 Then
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid2").Specific
                            sSQL = " select isnull(U_BOMS,'') from [@SJ_MMSBOMC1] where DocEntry = '" & SqlText(srset(0)(0)) & "' and U_ItemCode = '" & SqlText(oGrid.DataTable.GetValue("物料代码", pVal.Row)) & "' "
                            srset = PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                            ' A "Y" flag marks a required component. The click is refused whether
                            ' it would tick or clear the box.
                            If srset(0)(0) = "Y" Then
                                MMS.GlobalObject.SboApplication.SetStatusBarMessage("当前物料是必选物料,不可取消!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Row -1 is the column header, so header clicks are ignored here.
                        If pVal.ItemUID = "Grid1" And pVal.ColUID = "物料代码" And pVal.BeforeAction = False And pVal.Row <> -1 Then
                            Dim sSQL As String
                            Dim srset As System.Data.DataRow()
                            Dim sItemCode As String = ""
                            Dim sVer As String = oForm.Items.Item("Ver").Specific.string
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid1").Specific
                            sItemCode = oGrid.DataTable.GetValue("物料代码", pVal.Row)
                            ' These three labels are the state the Update button depends on: LPrd
                            ' is the parent item, LSType is its selection type, and LLine is the
                            ' Grid1 row index written back into 是否选配 after saving.
                            oForm.Items.Item("LPrd").Specific.Caption = oGrid.DataTable.GetValue("物料代码", pVal.Row)
                            oForm.Items.Item("LSType").Specific.Caption = oGrid.DataTable.GetValue("选择类型", pVal.Row)
                            oForm.Items.Item("LLine").Specific.Caption = pVal.Row
                            ' Mode C takes the parent item, version and this form's DocEntry, and
                            ' returns that parent's components with their current selection.
                            sSQL = "exec SJ_MMSBOMSet '" & SqlText(sItemCode) & "','" & SqlText(sVer) & "','C','" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            srset = PublicClass.PublicFun.Get_DataRow(sSQL, MMS.GlobalObject.Connection, "")
                            Try
                                If srset.Length > 0 Then

                                    oForm.Freeze(True)
                                    oGrid = oForm.Items.Item("Grid2").Specific
                                    ' Grid2 is bound to data table 1, named DataTable2, which is
                                    ' separate from the child form's table.
                                    oForm.DataSources.DataTables.Item("DataTable2")
                                    oForm.DataSources.DataTables.Item(1).ExecuteQuery(sSQL)
                                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable2")
                                    ' Column 0 (选择) is the only editable column. Columns 1 to 7
                                    ' are locked so only the checkbox can be changed.
                                    oGrid.Columns.Item(0).Type = BoGridColumnType.gct_CheckBox
                                    CObj(oGrid.Columns.Item(1)).LinkedObjectType = "4"
                                    oGrid.Columns.Item(1).Editable = False
                                    oGrid.Columns.Item(2).Editable = False
                                    oGrid.Columns.Item(3).Editable = False
                                    oGrid.Columns.Item(4).Editable = False
                                    oGrid.Columns.Item(5).Editable = False
                                    oGrid.Columns.Item(6).Editable = False
                                    oGrid.Columns.Item(7).Editable = False
                                    oForm.Freeze(False)
                                Else
                                    MMS.GlobalObject.SboApplication.SetStatusBarMessage("当前无满足条件数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception

                            End Try


                        ElseIf (pVal.ItemUID = "Update" And pVal.BeforeAction = False) Then
                            ' The Update handler deletes stale rows, builds one SQL batch of a
                            ' delete plus one insert per ticked Grid2 row, validates the count,
                            ' and then runs the batch.
                            Dim sSQL, sUpFather, sUpFN, sUpFA As String
                            Dim oGrid As SAPbouiCOM.Grid
                            Dim iCount As Integer = 0
                            ' Mode F returns the parent items that still belong to this document.
                            ' Column 1 of each row is collected below.
                            sSQL = "exec SJ_MMSBOMSet '" & SqlText(oForm.Items.Item("ItemCode").Specific.string) & "','" & SqlText(oForm.Items.Item("Ver").Specific.string) & "','F','" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "'"
                            MMS.GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                            If MMS.GlobalObject.RecordSet.Length > 0 Then
                                ' Builds an IN list. For example, results A and B give
                                ' ('A','B',''). The trailing '' closes the last comma, and an
                                ' empty result gives ('').
                                sUpFather = "("
                                For i = 0 To MMS.GlobalObject.RecordSet.Length - 1
                                    sUpFather = sUpFather + "'" + SqlText(MMS.GlobalObject.RecordSet(i)(1)) + "',"
                                Next
                                sUpFather = sUpFather + "'')"
                            Else
                                sUpFather = "('')"
                            End If
                            ' This delete runs at once and removes this document's rows whose
                            ' U_Father is no longer in the list. It is not undone if the
                            ' validation below cancels the update.
                            sSQL = " delete [SJ_MMSBOMC1] where Lot = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' " & Chr(10) & " and U_Father not in  " & sUpFather & " " & Chr(20)
                            PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                            ' Starts the batch by deleting the current parent's earlier
                            ' selections. The inserts are appended to the same string so old and
                            ' new rows are replaced in one call at the end.
                            sSQL = " delete [SJ_MMSBOMC1] where Lot = '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "' " & Chr(10) & " and U_Father = '" & SqlText(oForm.Items.Item("LPrd").Specific.Caption) & "' " & Chr(20)

                            oGrid = oForm.Items.Item("Grid2").Specific
                            ' Every ticked row in Grid2 adds one insert, and iCount counts them
                            ' for the checks that follow.
                            For iRow = 0 To oGrid.Rows.Count - 1
                                If oGrid.DataTable.GetValue("选择", iRow) = "Y" Then
                                    sUpFN = oGrid.DataTable.GetValue("更新物料", iRow)
                                    sUpFA = oGrid.DataTable.GetValue("描述", iRow)
                                    iCount = iCount + 1
                                    ' With no replacement item, the BOM line is copied unchanged
                                    ' under Lot = DocEntry. U_UpItemCode and U_UpItemName get the
                                    ' blank 更新物料 value and the 描述 text.
                                    If Trim(sUpFN) = "" Then
                                        sSQL = sSQL + " INSERT INTO [SJ_MMSBOMC1]		" & Chr(13) & Chr(10) & _
                                                      " ([Lot],[DocEntry],[LineId],[VisOrder],[Object],[LogInst],[U_Select],[U_Father]" & Chr(13) & Chr(10) & _
                                                      " ,[U_ItemCode],[U_ItemName],[U_GROP],[U_LossRate],[U_QTY],[U_EMC],[U_Unit]" & Chr(13) & Chr(10) & _
                                                      " ,[U_Warehouse],[U_IMethod],[U_Price],[U_OP],[U_Remark],[U_NQty],[U_BItemCode]" & Chr(13) & Chr(10) & _
                                                      " ,[U_BCardCode],[U_CardCode],[U_CardName],[U_LeadTime],[U_Site],[U_PurType]" & Chr(13) & Chr(10) & _
                                                      " ,[U_BOMCode],[U_BOMS],[U_UpItemCode],[U_UpItemName])" & Chr(13) & Chr(10) & _
                                                      " select '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "',  " & Chr(13) & Chr(10) & _
                                                      " t1.DocEntry,[LineId],[VisOrder],t1.[Object],t1.[LogInst],[U_Select],[U_Father]  " & Chr(13) & Chr(10) & _
                                                      "  ,[U_ItemCode],[U_ItemName],[U_GROP],[U_LossRate],t1.[U_QTY],[U_EMC],[U_Unit]   " & Chr(13) & Chr(10) & _
                                                      "  ,[U_Warehouse],[U_IMethod],[U_Price],[U_OP],t1.[U_Remark],[U_NQty],[U_BItemCode]  " & Chr(13) & Chr(10) & _
                                                      "  ,[U_BCardCode],[U_CardCode],[U_CardName],[U_LeadTime],[U_Site],[U_PurType]  " & Chr(13) & Chr(10) & _
                                                      "  ,t1.[U_BOMCode],[U_BOMS], '" & SqlText(sUpFN) & "', '" & SqlText(sUpFA) & "' from [@SJ_MMSBOMC1] t1 left join [@SJ_MMSBOMC] t2 on t1.DocEntry = t2.DocEntry   " & Chr(13) & Chr(10) & _
                                                      " where t2.U_BOMCode = '" & SqlText(oForm.Items.Item("Ver").Specific.string) & "' and t1.U_Father = '" & SqlText(oForm.Items.Item("LPrd").Specific.Caption) & "' " & " and t1.U_ItemCode = '" & SqlText(oGrid.DataTable.GetValue("物料代码", iRow)) & "' " & Chr(13) & Chr(10)
                                    Else
                                        ' With a replacement item, its code and the 描述 text go
                                        ' into U_ItemCode and U_ItemName. The original component's
                                        ' code and name move to U_UpItemCode and U_UpItemName. The
                                        ' source row is found by BOM code Ver, parent LPrd and the
                                        ' Grid2 item code.
                                        sSQL = sSQL + " INSERT INTO [SJ_MMSBOMC1]		" & Chr(13) & Chr(10) & _
                                                      " ([Lot],[DocEntry],[LineId],[VisOrder],[Object],[LogInst],[U_Select],[U_Father]" & Chr(13) & Chr(10) & _
                                                      " ,[U_ItemCode],[U_ItemName],[U_GROP],[U_LossRate],[U_QTY],[U_EMC],[U_Unit]" & Chr(13) & Chr(10) & _
                                                      " ,[U_Warehouse],[U_IMethod],[U_Price],[U_OP],[U_Remark],[U_NQty],[U_BItemCode]" & Chr(13) & Chr(10) & _
                                                      " ,[U_BCardCode],[U_CardCode],[U_CardName],[U_LeadTime],[U_Site],[U_PurType]" & Chr(13) & Chr(10) & _
                                                      " ,[U_BOMCode],[U_BOMS],[U_UpItemCode],[U_UpItemName])" & Chr(13) & Chr(10) & _
                                                      " select '" & SqlText(oForm.Items.Item("DocEntry").Specific.string) & "',  " & Chr(13) & Chr(10) & _
                                                      " t1.DocEntry,[LineId],[VisOrder],t1.[Object],t1.[LogInst],[U_Select],[U_Father]  " & Chr(13) & Chr(10) & _
                                                      "  ,'" & SqlText(sUpFN) & "' , '" & SqlText(sUpFA) & "',[U_GROP],[U_LossRate],t1.[U_QTY],[U_EMC],[U_Unit]   " & Chr(13) & Chr(10) & _
                                                      "  ,[U_Warehouse],[U_IMethod],[U_Price],[U_OP],t1.[U_Remark],[U_NQty],[U_BItemCode]  " & Chr(13) & Chr(10) & _
                                                      "  ,[U_BCardCode],[U_CardCode],[U_CardName],[U_LeadTime],[U_Site],[U_PurType]  " & Chr(13) & Chr(10) & _
                                                      "  ,t1.[U_BOMCode],[U_BOMS],[U_ItemCode] , [U_ItemName] from [@SJ_MMSBOMC1] t1 left join [@SJ_MMSBOMC] t2 on t1.DocEntry = t2.DocEntry   " & Chr(13) & Chr(10) & _
                                                      " where t2.U_BOMCode = '" & SqlText(oForm.Items.Item("Ver").Specific.string) & "' and t1.U_Father = '" & SqlText(oForm.Items.Item("LPrd").Specific.Caption) & "' " & " and t1.U_ItemCode = '" & SqlText(oGrid.DataTable.GetValue("物料代码", iRow)) & "' " & Chr(13) & Chr(10)
                                    End If

                                End If
                            Next
                            ' When nothing is ticked, the user must confirm. Confirming clears
                            ' 是否选配 on the Grid1 row held in LLine, and the batch then runs with
                            ' only its delete, which erases the parent's earlier selection.
                            ' Cancelling stops the update.
                            If iCount = 0 Then
                                If MMS.GlobalObject.SboApplication.MessageBox("未选择BOM组件，此操作会删除之前对 " & oForm.Items.Item("LPrd").Specific.Caption & " 选配信息！", 1, "确定", "取消", "") = 1 Then
                                    oGrid = oForm.Items.Item("Grid1").Specific
                                    oGrid.DataTable.SetValue("是否选配", oForm.Items.Item("LLine").Specific.Caption, "")
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            ElseIf iCount > 0 Then
                                ' For a 单选 parent, more than one ticked row is refused. For
                                ' example, iCount = 2 shows the message and runs nothing, but the
                                ' delete above has already run.
                                If oForm.Items.Item("LSType").Specific.Caption = "单选" And iCount > 1 Then
                                    MMS.GlobalObject.SboApplication.MessageBox("当前物料清单子健关系为单选,只能选择一种子健！")
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    oGrid = oForm.Items.Item("Grid1").Specific
                                    ' Marks the Grid1 row as 已选配. The close handler reads this
                                    ' flag.
                                    oGrid.DataTable.SetValue("是否选配", oForm.Items.Item("LLine").Specific.Caption, "已选配")
                                End If
                            End If
                            ' sSQL always holds at least the delete from above, so once validation
                            ' passes the batch always runs and success is reported.
                            If sSQL <> "" Then
                                PublicClass.PublicFun.RecordSet(sSQL, MMS.GlobalObject.Connection, "")
                                MMS.GlobalObject.SboApplication.MessageBox("选配成功！")
                            End If
                        End If
                    End If
                ' Only the before pass is handled, so the linked form is updated before this one
                ' disappears.
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If MMS.GlobalObject.Module_FormModuleHas2.ContainsKey(pVal.FormUID) Then
                            Dim oUDform As SAPbouiCOM.Form
                            Dim oMat As SAPbouiCOM.Matrix
                            ' The linked form is found through Module_FormModuleHas2. Its matrix
                            ' is item 38 with column U_BOMS when the form type is 139, and Mat1
                            ' with column BOMS otherwise.
                            oUDform = MMS.GlobalObject.SboApplication.Forms.Item(MMS.GlobalObject.Module_FormModuleHas2.Item(pVal.FormUID))
                            If oUDform.Type = 139 Then
                                oMat = oUDform.Items.Item("38").Specific
                            Else
                                oMat = oUDform.Items.Item("Mat1").Specific
                            End If
                            ' Both mappings are removed first, so the link is gone even when an
                            ' early Exit Sub follows.
                            MMS.GlobalObject.Form_ModuleHas2.Remove(MMS.GlobalObject.Module_FormModuleHas2.Item(pVal.FormUID).ToString())
                            MMS.GlobalObject.Module_FormModuleHas2.Remove(pVal.FormUID)
                            Dim oGrid As SAPbouiCOM.Grid
                            oGrid = oForm.Items.Item("Grid1").Specific
                            If oGrid.Rows.Count > 0 Then
                                ' The first Grid1 row not marked 已选配 decides the result. The
                                ' linked matrix row IsSelectRow becomes 未选配, the form is put in
                                ' update mode, item 1 is clicked, the cell is clicked again, and
                                ' the loop ends with Exit Sub.
                                For iRow = 0 To oGrid.Rows.Count - 1
                                    If oGrid.DataTable.GetValue("是否选配", iRow) <> "已选配" Then
                                        If oUDform.Type = 139 Then
                                            If oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string <> "未选配" Then
                                                oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "未选配"
                                                oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                                oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            End If
                                        Else
                                            If oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string <> "未选配" Then
                                                oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "未选配"
                                                oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                                oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                                oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                            End If
                                            ' For this TypeEx the status is also written straight
                                            ' to rdr1. The row is located by the ORNO and ORLN
                                            ' cells of the same matrix row.
                                            If oUDform.TypeEx = "2011001010" Then
                                                Dim sPSql As String = ""
                                                sPSql = " update rdr1 set u_boms = N'未选配' where docentry = '" & SqlText(oMat.Columns.Item("ORNO").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "'  and LineNum = '" & SqlText(oMat.Columns.Item("ORLN").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "' "
                                                PublicClass.PublicFun.RecordSet(sPSql, MMS.GlobalObject.Connection, "")
                                            End If
                                        End If
                                        Exit Sub
                                    End If
                                Next
                            ElseIf oGrid.Rows.Count = 0 Then
                                If oUDform.Type = 139 Then
                                    oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "无选配清单"
                                    oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Else
                                    If oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string <> "无选配清单" Then
                                        oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "无选配清单"
                                        oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                        oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                    If oUDform.TypeEx = "2011001010" Then
                                        Dim sPSql As String = ""
                                        sPSql = " update rdr1 set u_boms = N'无选配清单' where docentry = '" & SqlText(oMat.Columns.Item("ORNO").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "'  and LineNum = '" & SqlText(oMat.Columns.Item("ORLN").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "' "
                                        PublicClass.PublicFun.RecordSet(sPSql, MMS.GlobalObject.Connection, "")
                                    End If
                                End If
                                Exit Sub
                            End If
                            ' Reached only when every Grid1 row is 已选配, so the linked row is
                            ' marked 已选配完整 and saved the same way.
                            If oUDform.Type = 139 Then
                                oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "已选配完整"
                                oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oMat.Columns.Item("U_BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Else
                                If oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string <> "已选配完整" Then
                                    oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string = "已选配完整"
                                    oUDform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    oUDform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    oMat.Columns.Item("BOMS").Cells.Item(MMS.GlobalObject.IsSelectRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                                If oUDform.TypeEx = "2011001010" Then
                                    Dim sPSql As String = ""
                                    sPSql = " update rdr1 set u_boms = N'已选配完整' where docentry = '" & SqlText(oMat.Columns.Item("ORNO").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "'  and LineNum = '" & SqlText(oMat.Columns.Item("ORLN").Cells.Item(MMS.GlobalObject.IsSelectRow).Specific.string) & "' "
                                    PublicClass.PublicFun.RecordSet(sPSql, MMS.GlobalObject.Connection, "")
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception not swallowed by an inner Try is shown in full as an error in the
            ' status bar.
            MMS.GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' No menu handling; the override exists only to satisfy BaseForm.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Quotes a value for embedding in SQL strings. Nothing and DBNull become "", anything else is
    ''' converted with CStr and each single quote is doubled, so A'B becomes A''B.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

End Class
End Namespace
