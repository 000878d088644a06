' Handles the screen events of a document form whose header is stored in @SJ_OURT and whose lines
' are stored in @SJ_OURT1, shown in matrix "Mat1". Each line points at a purchase order line
' through U_PurDoc and U_PurLine and carries inspection quantities. ItemEvent fills fields from
' choose-from-list picks, copies header date and time into lines, and validates rows before the
' main button "1" saves. It also runs two database actions, "Confirm" and "Create", which both end
' by reloading the saved document through find mode. MenuEvent keeps field enabling in step with
' navigation, add and find modes, and handles adding and deleting rows. The shared dictionaries
' Form_ModuleHas and Module_FormModuleHas link this form to a child list form opened by
' "CopyFrom".
Imports System.Xml
Imports System.Reflection
Imports SAPbouiCOM
Imports PublicClass
Imports Prints

Namespace MMS
''' <summary>
''' Form controller for the inspection document; BaseForm routes UI item and menu events for this
''' form type to the overrides below.
''' </summary>
Public Class MPS_OURT : Inherits BaseForm
    ''' <summary>
    ''' Shared, so a single value is seen by every open instance of this form.
    ''' </summary>
    Public Shared sProCode As String
#Region "Item_Event"
    ''' <summary>
    ''' Dispatches on pVal.EventType; every branch runs inside one outer Try, so an unexpected
    ''' exception ends up as a status-bar message instead of escaping into the UI API callback.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' While a child list form opened through "CopyFrom" is registered for this form, the
        ' default handling is cancelled and the child is brought forward; the Select Case below
        ' still runs for the same event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                ' Only the after-action is handled, once the user has made a pick; the matrix
                ' reference is fetched first because most branches write into it.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim objmatrix As SAPbouiCOM.Matrix
                    objmatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "DetePro" Then
                                ' Each target field has its own empty Try, so a field missing from
                                ' the chooser's result leaves that cell unchanged and the
                                ' remaining cells are still filled.
                                Try
                                    objmatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    objmatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    ' DeteType is a combo box, so the returned value is selected
                                    ' by value instead of being written as text.
                                    objmatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch ex As Exception
                                End Try
                                Try
                                    objmatrix.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteTool", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    objmatrix.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassCaps", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    objmatrix.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PassLow", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    objmatrix.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DeteLevl", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    ' The detection date comes from Get_NowDate(Connection), not
                                    ' from the client clock, so every row gets the same date
                                    ' source.
                                    objmatrix.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(Connection)
                                Catch ex As Exception
                                End Try
                            ElseIf pVal.ColUID = "TWarehouse" Then
                                Try
                                    objmatrix.Columns.Item("TWarehouse").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf pVal.ItemUID = "CardCode" Then
                            ' Both the CardCode and CardName choosers fill the code and the name,
                            ' so picking on either field always sets the pair together.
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
                        ' A pick counts as an edit; switching from OK to update mode lets button
                        ' "1" save the changed values.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' Fires only after the user actually changed DocDate or DocTime, so moving
                    ' focus through these fields without typing copies nothing.
                    If (pVal.ItemUID = "DocDate" Or pVal.ItemUID = "DocTime") And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim objmatrix As SAPbouiCOM.Matrix
                        Dim Count As Integer
                        objmatrix = oForm.Items.Item("Mat1").Specific
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        ' Freezing avoids a redraw per cell, and the Finally unfreezes even if a
                        ' cell write throws part way through the loop.
                        oForm.Freeze(True)
                        Try
                            ' Matrix rows are 1-based; with three rows and DocDate changed, rows
                            ' 1, 2 and 3 all receive the new ClaimDate and ClaimTime.
                            For Count = 1 To objmatrix.RowCount
                                objmatrix.Columns.Item("ClaimDate").Cells.Item(Count).Specific.string = oForm.Items.Item("DocDate").Specific.string
                                objmatrix.Columns.Item("ClaimTime").Cells.Item(Count).Specific.string = oForm.Items.Item("DocTime").Specific.string
                            Next
                        Finally
                            oForm.Freeze(False)
                        End Try
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Pre-save validation of button "1" in add or update mode; setting
                        ' BubbleEvent to False stops the save itself.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            Dim oDBD As SAPbouiCOM.DBDataSource
                            oDBD = oForm.DataSources.DBDataSources.Item("@SJ_OURT")
                            ' A header with U_Status "Y" is finished and must not be saved again,
                            ' whatever was edited.
                            If Trim(oDBD.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("已经创建完成，不允许执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Called with U_ItemCode as its key column before the row checks, so
                            ' the checks below see the matrix after this cleanup.
                            Menu_Del_MatErrRow("Mat1", "@SJ_OURT1", oForm, "U_ItemCode", "", "", "")
                            Dim objmatrix As SAPbouiCOM.Matrix
                            Dim Count As Integer
                            objmatrix = oForm.Items.Item("Mat1").Specific
                            ' An empty matrix is rejected; otherwise each visible row needs
                            ' ItemCode, PchkDoc and PchkLine.
                            If objmatrix.VisualRowCount > 0 Then
                                For Count = 1 To objmatrix.VisualRowCount
                                    ' The first failing row stops the loop; for example, if row 2
                                    ' has an item but no PchkDoc, the message names row [2] and
                                    ' rows 3 onward are not checked.
                                    If Trim(objmatrix.Columns.Item("ItemCode").Cells.Item(Count).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Trim(objmatrix.Columns.Item("PchkDoc").Cells.Item(Count).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & Count & "]行采购订单不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If Trim(objmatrix.Columns.Item("PchkLine").Cells.Item(Count).Specific.string) = "" Then
                                        SboApplication.SetStatusBarMessage("第[" & Count & "]行采购订单行不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                            Else
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If
                    If pVal.BeforeAction = False Then
                        ' Opens the list form used to copy data in; this is only allowed in add
                        ' mode.
                        If pVal.ItemUID = "CopyFrom" Then
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            Dim strCardCode As String
                            strCardCode = ""
                            ' CardCode is read before oForm is replaced by the new form, because
                            ' afterwards oForm no longer refers to this document.
                            If oForm.Items.Item("CardCode").Specific.string <> "" Then
                                strCardCode = oForm.Items.Item("CardCode").Specific.string
                            End If
                            Dim FormID As Integer
                            ' The child form is built from an XML layout embedded as a manifest
                            ' resource of this assembly.
                            oForm = FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.外协送检单清单.xml"), FormCount, "")
                            oForm.Items.Item("Type").Specific.Select("S", SAPbouiCOM.BoSearchKey.psk_ByValue)
                            ' Links are registered in both directions: keyed by this form's UID
                            ' for the guard at the top of ItemEvent, and keyed by the child's UID
                            ' for the reverse lookup.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            ' The child starts filtered to the business partner already chosen
                            ' here, or to an empty code if none was chosen.
                            oForm.Items.Item("CardCode").Specific.string = strCardCode
                            Exit Sub
                        ElseIf pVal.ItemUID = "Confirm" Then
                            If oForm.Items.Item("Confirm").Enabled = False Then
                                Exit Sub
                            End If
                            Dim strSQL As String
                            Dim oDataRow As DataRow()
                            Dim oTest1 As String = ""
                            Dim oTest2 As String = ""
                            Dim oTest3 As String = ""
                            Dim oTest4 As String = ""
                            Dim oTest5 As String = ""
                            Dim oTest6 As String = ""
                            Dim oFind, oFind2 As Boolean
                            oFind = False
                            oFind2 = False
                            ' OK mode means the screen matches the database; every check below
                            ' queries the stored rows, not the matrix.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查客户编码是否选定
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P 开始检查
                            'P1 检查当前单据是否已经过账完毕(状态为Y)，如果是 提示并结束操作
                            strSQL = "select DocEntry from  [@SJ_OURT] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_Status,'') = 'Y' "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("当前单据内容已确认检验结果，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P1  检查当前单据是否已经取消(状态为C)，如果是 提示并结束操作
                            strSQL = "select DocEntry from  [@SJ_OURT] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_Status,'') = 'C' "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P2  有未检验物料是否检验完成，否则操作终止
                            strSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_OURT1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_IsCheck,'N') <> 'Y' AND ISNULL(U_Choose,'N') = 'Y' ORDER BY VisOrder "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("行 - [" & Trim(oDataRow(0)(0)) & "] 对应物料 - [" & Trim(oDataRow(0)(1)) & "] 还未检验完成，请先检验完成或取消选中此行物料再执行此操作，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' P3 检查是否有选中物料已经检验完但未确认
                            strSQL = "select TOP 1 1 VisOrder from  [@SJ_OURT1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsConfirm,'N') <> 'Y'    "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length <= 0 Then
                                SboApplication.SetStatusBarMessage("未选中有效的未转储/退货物料行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P4 选中行是否有未确认的
                            strSQL = "select DocEntry from  [@SJ_OURT1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_InQty,0) > 0 AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_IsConfirm,'N') = 'N'  "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                If Set_MsgBox(SboApplication, SBOLanguage, "是否确认前选中行的检验结果，并确认?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                    ' Sums U_ChkQty of the selected inspected lines per purchase
                                    ' order line and joins them to POR1; any row returned has a
                                    ' checked total above the ordered quantity. For example,
                                    ' ordered 100 with two lines checking 60 and 50 gives 110 >
                                    ' 100, and the action stops.
                                    strSQL = "select top 1 t0.U_PurDoc,t0.U_PurLine ,t0.ItemCode 
from (	select	t1.DocEntry, 
				t1.U_PurDoc, 
				t1.U_PurLine, 
				min(t1.U_ItemCode) as ItemCode, 
				SUM(t1.U_ChkQty) ChkQty, 
				SUM(isnull(t1.U_GoodQty,0)+isnull(t1.U_GoodQty2,0)) as GoodQty 
		from [@SJ_OURT1] t1 
		where t1.DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' and t1.U_IsCheck = 'Y' and t1.U_Choose = 'Y'  
		group by  t1.DocEntry,t1.U_PurDoc ,t1.U_PurLine 
		) t0  
		 
		inner join (	select	t1.DocEntry, 
						t1.LineNum, 
						SUM(t1.Quantity) Quantity 
				from POR1 t1 
				where t1.DocEntry in (select U_PurDoc from [@SJ_OURT1] where DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "') 
				group by  t1.DocEntry,t1.LineNum 
				) t1 on t0.U_PurDoc = t1.DocEntry and t0.U_PurLine = t1.LineNum 
where t1.Quantity < t0.ChkQty "
                                    RecordSet = Get_DataRow(strSQL, Connection, "")
                                    If RecordSet.Length > 0 Then
                                        SboApplication.SetStatusBarMessage("未选中有效的未转储/退货物料行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Builds a single batch. First, POR1 quantity fields are
                                    ' overwritten with sums over @SJ_OURT1 grouped by a
                                    ' "DocEntry*LineNum" text key. For example, U_PurDoc 15 with
                                    ' U_PurLine 0 gives "15*0", which matches the POR1 row
                                    ' DocEntry 15, LineNum 0. The grouping spans every @SJ_OURT1
                                    ' row with that key, not only this document's rows.
                                    strSQL = "update POR1  
set   U_ComQty = t2.U_InQty, 
      U_ChkQty = t2.U_ChkQty, 
      U_SChkQty = t2.U_SQty, 
	    U_GoodQty = t2.U_GoodQty, 
	    U_GoodQty2 = t2.U_GoodQty2, 
	    U_LQty = t2.U_LQty  
from POR1 t1 right  join 	 
			(	SELECT	CAST(U_PurDoc as nvarchar(10)) + '*' + CAST(U_PurLine as nvarchar(10)) Doc , 
						SUM(ISNULL(U_InQty,0)) U_InQty, 
						SUM(ISNULL(U_SQty,0)) U_SQty, 
						SUM(ISNULL(U_ChkQty,0)) U_ChkQty, 
						SUM(ISNULL(U_GoodQty,0)) U_GoodQty, 
						SUM(ISNULL(U_GoodQty2,0)) U_GoodQty2, 
						SUM(ISNULL(U_LQty,0)) U_LQty 
				FROM [@SJ_OURT1]   
				GROUP BY CAST(U_PurDoc as nvarchar(10)) + '*' + CAST(U_PurLine as nvarchar(10)) 
			) T2  
			on CAST(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10))  
			= t2.Doc "
                                    ' Each appended statement starts right after the previous
                                    ' string's trailing space, so the pieces concatenate into
                                    ' separate statements of the same batch.
                                    strSQL = strSQL & "update [@SJ_OURT1] set U_IsConfirm = 'Y' where  U_Choose = 'Y' and U_IsCheck = 'Y' and docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' "
                                    ' Once no line of this document has U_IsConfirm "N" (null
                                    ' counts as "N"), the header is closed with U_Status "Y".
                                    strSQL = strSQL & "if not exists(select * from [@SJ_OURT1] where DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' and isnull(U_IsConfirm,'N') = 'N') 
begin 
	update [@SJ_OURT] set U_Status = 'Y' where DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.String).Replace("'", "''") & "' 
end "
                                    ' A failure only shows a status message; the reload below runs
                                    ' in both cases.
                                    Try
                                        PublicFun.RecordSet(strSQL, Connection, "")
                                        SboApplication.SetStatusBarMessage("检验结果确认完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    Catch ex As Exception
                                        SboApplication.SetStatusBarMessage("检验结果确认失败！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    End Try
                                    ' Reloads the document: the number is kept, find mode is set,
                                    ' the number is typed in, and button "1" is clicked to run the
                                    ' find, which leaves the form showing fresh data in OK mode.
                                    Try
                                        oForm.Freeze(True)
                                        Dim stMyKey As String = oForm.Items.Item("DocNum").Specific.string
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                        oForm.Items.Item("DocNum").Enabled = True
                                        oForm.Items.Item("DocNum").Specific.string = stMyKey
                                        ' Clicking WL_XL moves focus off DocNum, which must happen
                                        ' before DocNum can be disabled.
                                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        oForm.Items.Item("DocNum").Enabled = False
                                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    Catch ex As Exception

                                    Finally
                                        oForm.Freeze(False)
                                    End Try
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        ElseIf pVal.ItemUID = "Create" Then
                            If oForm.Items.Item("Create").Enabled = False Then
                                Exit Sub
                            End If
                            Dim strSQL As String
                            Dim oDataRow As DataRow()
                            Dim oTest1 As String = ""
                            Dim oTest2 As String = ""
                            Dim sLineIds As String = ""
                            Dim sNewDocEntry As String = ""
                            Dim oTest5 As String = ""
                            Dim oTest6 As String = ""
                            Dim oFind, oFind2 As Boolean
                            oFind = False
                            oFind2 = False
                            ' The same OK-mode, partner, status and inspection checks as Confirm
                            ' guard this action, because it also reads stored rows.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '检查客户编码是否选定
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("客户编码不能为空，请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P 开始检查
                            'P1 检查当前单据是否已经过账完毕(状态为Y)，如果是 提示并结束操作
                            strSQL = "select DocEntry from  [@SJ_OURT] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_Status,'') = 'Y' "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("当前单据内容已经过账完毕，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P1  检查当前单据是否已经取消(状态为C)，如果是 提示并结束操作
                            strSQL = "select DocEntry from  [@SJ_OURT] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_Status,'') = 'C' "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("当前单据已经取消，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            'P2  有未检验物料是否检验完成，否则操作终止
                            strSQL = "select TOP 1 VisOrder+1 VisOrder,isnull(u_itemcode,'') u_itemcode from  [@SJ_OURT1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_IsCheck,'N') <> 'Y' AND ISNULL(U_Choose,'N') = 'Y' ORDER BY VisOrder "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length > 0 Then
                                SboApplication.SetStatusBarMessage("行 - [" & Trim(oDataRow(0)(0)) & "] 对应物料 - [" & Trim(oDataRow(0)(1)) & "] 还未检验完成，请先检验完成或取消选中此行物料再执行此操作，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' P3 检查是否有选中物料
                            strSQL = "select TOP 1 1 VisOrder from  [@SJ_OURT1] where   DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND  ISNULL(U_IsCheck,'N') = 'Y' AND ISNULL(U_Choose,'N') = 'Y' AND ISNULL(U_IsCreate,'N') <> 'Y'  "
                            oDataRow = Get_DataRow(strSQL, Connection, "")
                            If oDataRow.Length <= 0 Then
                                SboApplication.SetStatusBarMessage("未选中有效的行，操作终止！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            If Set_MsgBox(SboApplication, SBOLanguage, "确认检验结果并且正式过账?", "Do you want to Create delivery?", "是", "否", "Yes", "No") Then
                                'P 完成采购收货 出库
                            Else
                                BubbleEvent = False
                                Exit Sub
                            End If
                            '连接账套
                            Call SetCompany(True, SboApplication, SboCompany)
                            Dim oDoc_PurchaseBack As SAPbobsCOM.Documents
                            Dim objRS, objRS1 As SAPbobsCOM.Recordset
                            ' The business object is oPurchaseDeliveryNotes; each qualifying line
                            ' below adds one line to it.
                            oDoc_PurchaseBack = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes)
                            objRS = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            objRS1 = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim oDBD_Detail As SAPbouiCOM.DBDataSource
                            oDBD_Detail = oForm.DataSources.DBDataSources.Item("@SJ_OURT1")
                            Try
                                ' The transaction covers both the document Add and the follow-up
                                ' flag update, so a rollback undoes them together.
                                SboCompany.StartTransaction()
                                oDoc_PurchaseBack.CardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                                oDoc_PurchaseBack.DocDate = Now()
                                oDoc_PurchaseBack.TaxDate = Now()
                                oDoc_PurchaseBack.DocDueDate = Now()
                                Dim iLineCount As Integer = 0
                                Dim oMatrix As SAPbouiCOM.Matrix
                                oMatrix = oForm.Items.Item("Mat1").Specific
                                Dim iCount As Integer
                                Dim rCount As Integer = 0
                                Dim iID As Integer = 0

                                ' Walks the @SJ_OURT1 data source by 0-based record index over
                                ' every loaded row, not the matrix.
                                For iCount = 0 To oDBD_Detail.Size - 1
                                    ' A line qualifies only with an item code, not yet created,
                                    ' selected, and U_InQty not above U_ChkQty. With InQty 8 and
                                    ' ChkQty 10 it is posted; with 12 and 10 it is skipped without
                                    ' a message. An empty quantity makes CDbl throw, which reaches
                                    ' the Catch and rolls back.
                                    If Trim(oDBD_Detail.GetValue("U_ItemCode", iCount)) <> "" And Trim(oDBD_Detail.GetValue("U_IsCreate", iCount)) <> "Y" And CDbl(oDBD_Detail.GetValue("U_InQty", iCount)) <= CDbl(oDBD_Detail.GetValue("U_ChkQty", iCount)) And Trim(oDBD_Detail.GetValue("U_Choose", iCount)) = "Y" Then

                                        SboApplication.SetStatusBarMessage("正在退货第 " & iCount + 1 & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        oDoc_PurchaseBack.Lines.ItemCode = Trim(oDBD_Detail.GetValue("U_ItemCode", iCount))
                                        oDoc_PurchaseBack.Lines.Quantity = CDbl(IIf(IsDBNull(oDBD_Detail.GetValue("U_InQty", iCount)), 0, oDBD_Detail.GetValue("U_InQty", iCount)))
                                        ' BaseEntry and BaseLine come from U_PurDoc and U_PurLine,
                                        ' the same pair the Confirm query joins to POR1, so each
                                        ' posted line is tied to that source line.
                                        oDoc_PurchaseBack.Lines.BaseEntry = Trim(oDBD_Detail.GetValue("U_PurDoc", iCount))
                                        oDoc_PurchaseBack.Lines.BaseLine = Trim(oDBD_Detail.GetValue("U_PurLine", iCount))
                                        oDoc_PurchaseBack.Lines.BaseType = "22"
                                        oDoc_PurchaseBack.Lines.WarehouseCode = Trim(oDBD_Detail.GetValue("U_FWarehouse", iCount))
                                        ' For batch-managed items, one batch line is filled with
                                        ' the batch from Get_BathByItemCode and the full U_InQty.
                                        If Item_IsManBtchNum(Trim(IIf(IsDBNull(oDBD_Detail.GetValue("U_ItemCode", iCount)), 0, oDBD_Detail.GetValue("U_ItemCode", iCount)))) Then
                                            oDoc_PurchaseBack.Lines.BatchNumbers.SetCurrentLine(0)
                                            oDoc_PurchaseBack.Lines.BatchNumbers.BatchNumber = Get_BathByItemCode(Trim(oDBD_Detail.GetValue("U_ItemCode", iCount)), "", "")
                                            oDoc_PurchaseBack.Lines.BatchNumbers.Quantity = CDbl(IIf(IsDBNull(oDBD_Detail.GetValue("U_InQty", iCount)), 0, oDBD_Detail.GetValue("U_InQty", iCount)))
                                            oDoc_PurchaseBack.Lines.BatchNumbers.Add()
                                            ' When the source warehouse uses bins, the whole
                                            ' quantity goes to the bin found from U_FLocation;
                                            ' SerialAndBatchNumbersBaseLine 0 ties the allocation
                                            ' to the single batch line added above.
                                            If If_WarehouseBinActivat(Trim(oDBD_Detail.GetValue("U_FWarehouse", iCount)), "") Then
                                                oDoc_PurchaseBack.Lines.BinAllocations.SetCurrentLine(0)
                                                oDoc_PurchaseBack.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                oDoc_PurchaseBack.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                oDoc_PurchaseBack.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBD_Detail.GetValue("U_FLocation", iCount)), "")
                                                oDoc_PurchaseBack.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDBD_Detail.GetValue("U_InQty", iCount)), 0, oDBD_Detail.GetValue("U_InQty", iCount)))
                                                oDoc_PurchaseBack.Lines.BinAllocations.Add()
                                            End If
                                        Else
                                            ' Items without batches still get a bin allocation
                                            ' when the warehouse uses bins, and skip batch data.
                                            If If_WarehouseBinActivat(Trim(oDBD_Detail.GetValue("U_FWarehouse", iCount)), "") Then
                                                oDoc_PurchaseBack.Lines.BinAllocations.SetCurrentLine(0)
                                                oDoc_PurchaseBack.Lines.BinAllocations.AllowNegativeQuantity = SAPbobsCOM.BoYesNoEnum.tNO
                                                oDoc_PurchaseBack.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = 0
                                                oDoc_PurchaseBack.Lines.BinAllocations.BinAbsEntry = Get_BinAbsEntryByLocation(Trim(oDBD_Detail.GetValue("U_FLocation", iCount)), "")
                                                oDoc_PurchaseBack.Lines.BinAllocations.Quantity = CDbl(IIf(IsDBNull(oDBD_Detail.GetValue("U_InQty", iCount)), 0, oDBD_Detail.GetValue("U_InQty", iCount)))
                                                oDoc_PurchaseBack.Lines.BinAllocations.Add()
                                            End If
                                        End If
                                        ' Collects the line ids of posted rows; ids 1 and 3 build
                                        ' "1,3,", which becomes "(1,3,'')" below, so the trailing
                                        ' comma is closed even when the list is otherwise empty.
                                        sLineIds = sLineIds & Trim(oDBD_Detail.GetValue("LineId", iCount)) & ","
                                        oDoc_PurchaseBack.Lines.Add()
                                    End If
                                Next
                                oTest2 = "(" & oTest2 & "'')"
                                sLineIds = "(" & sLineIds & "'')"
                                ' Add returns nonzero on failure; the DI API error text is shown
                                ' and the action ends.
                                If oDoc_PurchaseBack.Add <> 0 Then
                                    Dim errCode As Integer
                                    Dim errMsg As String = ""
                                    SboCompany.GetLastError(errCode, errMsg)
                                    Dim oTransAction As String = ""
                                    SboApplication.MessageBox("生成采购收货失败！ - " & errMsg, 1, "Ok", "", "")
                                    Exit Sub
                                Else
                                    Dim sUpdateSql As String = ""
                                    ' The key of the new delivery document is stored on each
                                    ' posted line as U_DelDoc.
                                    SboCompany.GetNewObjectCode(sNewDocEntry)
                                    ' Only the lines posted in this run, identified by their
                                    ' LineId, are marked as created.
                                    sUpdateSql = " update [@SJ_OURT1] set U_IsCreate = N'Y',U_DelDoc = '" & sNewDocEntry & "' where   docentry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' and LineId in " & sLineIds & " "
                                    sUpdateSql = sUpdateSql & "   IF EXISTS(SELECT TOP 1 1  FROM [@SJ_OURT1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') <> N'N' )  
SELECT 'TRUE'  
ELSE  
SELECT 'FALSE' "
                                    ' When no line is left with U_IsCreate "N" (null counts as
                                    ' "N"), the header status becomes "Y".
                                    sUpdateSql = sUpdateSql & "IF NOT EXISTS(SELECT TOP 1 1  FROM [@SJ_OURT1] WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' AND ISNULL(U_IsCreate,'N') = N'N') 
UPDATE [@SJ_OURT] SET U_Status = 'Y' WHERE DocEntry = '" & Trim(oForm.Items.Item("DocEntry").Specific.string).Replace("'", "''") & "' "
                                    ' Runs on the DI API recordset, so it is inside the open
                                    ' transaction that is committed next.
                                    objRS1.DoQuery(sUpdateSql)
                                    SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                    SboApplication.SetStatusBarMessage("添加采购收货 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                End If
                            Catch ex As Exception
                                ' Any exception after StartTransaction rolls back both the
                                ' document and the flag updates.
                                SboCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                SboApplication.MessageBox("添加库存转储单\采购退货单 失败！" & ex.Message, 1, "Ok", "", "")
                                Exit Sub
                            End Try
                            ' The connection is released after the commit and the COM object
                            ' reference is cleared before collection.
                            If SboCompany.Connected = True Then
                                SboCompany.Disconnect()
                            End If
                            SboCompany = Nothing
                            GC.Collect()
                            ' Same reload sequence as after Confirm, so the new flags and the
                            ' header status appear on screen.
                            Try
                                oForm.Freeze(True)
                                Dim stMyKey As String = oForm.Items.Item("DocNum").Specific.string
                                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oForm.Items.Item("DocNum").Enabled = True
                                oForm.Items.Item("DocNum").Specific.string = stMyKey
                                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Items.Item("DocNum").Enabled = False
                                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ItemUID = "Mat1" Then
                            Dim intNumber As Integer
                            Dim objmatrix As SAPbouiCOM.Matrix
                            objmatrix = oForm.Items.Item("Mat1").Specific
                            ' Clicks on the header row (row 0) or below the last visible row are
                            ' ignored.
                            If pVal.Row > 0 And pVal.Row <= objmatrix.VisualRowCount Then
                                Item_Click_MatrixRow("Mat1", oForm, pVal.Row)
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form stays in add mode, so the print date and
                    ' user defaults are set again for the next document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oForm)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        Try
                            Dim objmatrix As SAPbouiCOM.Matrix
                            objmatrix = oForm.Items.Item("Mat1").Specific
                            Dim oDBD_Detail As SAPbouiCOM.DBDataSource
                            oDBD_Detail = oForm.DataSources.DBDataSources.Item("@SJ_OURT1")
                            oForm.Freeze(True)
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim strSQL As String = ""
                            ' The user's U_PurStor flag in OUSR decides whether "Create" is
                            ' enabled; if the user row is missing, the button keeps its current
                            ' state.
                            strSQL = "SELECT ISNULL(U_PurStor,'N') FROM OUSR WHERE USER_CODE = N'" & Trim(sSysUserName).Replace("'", "''") & "' "
                            RecordSet = Get_DataRow(strSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                If Trim(RecordSet(0)(0)) = "N" Then
                                    oForm.Items.Item("Create").Enabled = False
                                Else
                                    oForm.Items.Item("Create").Enabled = True
                                End If
                            End If
                            ' The matrix row "count" reads data source record count-1, which
                            ' relies on the matrix rows following the data source order.
                            If objmatrix.VisualRowCount > 0 Then
                                For count As Integer = 1 To objmatrix.VisualRowCount
                                    ' Lines already created or returned become read-only; every
                                    ' other line has columns 1 and 10 set editable.
                                    If Trim(oDBD_Detail.GetValue("U_IsCreate", count - 1)) = "Y" OrElse Trim(oDBD_Detail.GetValue("U_IsReturn", count - 1)) = "Y" Then
                                        objmatrix.CommonSetting.SetRowEditable(count, False)
                                    Else
                                        objmatrix.CommonSetting.SetCellEditable(count, 1, True)
                                        objmatrix.CommonSetting.SetCellEditable(count, 10, True)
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

#End Region

#Region "Menu_Event"
    ''' <summary>
    ''' Handles menu commands against the active form, which is assumed to be this document form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' After record navigation the add and find menus are re-enabled, and in OK mode the key
        ' and status fields are locked.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            '导航 防止跳转
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' Focus is moved to WL_XL first, because an item that has focus cannot be
                    ' disabled.
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                    oForm.Items.Item("PrtDate").Enabled = False
                End If
                ' Navigation always returns to pane 1, whichever pane was showing before.
                oForm.PaneLevel = 1
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            '添加数据
            Try
                oForm.Freeze(True)
                ' In add mode the add menu is disabled, since the form already is a new document,
                ' and header defaults are filled.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Call Set_FormData(oForm)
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
                '查找数据
                oForm.Freeze(True)
                ' In find mode DocNum, Status and PrtDate are opened so they can be used as search
                ' criteria.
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
            ' Adds a matrix row through Menu_Add_MatrixRow, passing DetePro as its column
            ' argument.
            Menu_Add_MatrixRow("", "Mat1", oForm, "DetePro", "")
        ElseIf pVal.MenuUID = "1293" Then
            If pVal.BeforeAction = False Then
                ' Outside add mode, after the deletion the main button is pressed, so the change
                ' is written right away.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ElseIf pVal.BeforeAction = True Then
                ' The user confirms before the row is removed; on confirmation outside add mode
                ' the form switches to update mode so the removal can be saved.
                If Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else : BubbleEvent = False
                End If
            End If
        Else
        End If
    End Sub

#End Region

#Region "自定义事件"
    ''' <summary>
    ''' Gives the print layout the current DocEntry as its key, so printing targets the document on
    ''' screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub

    ''' <summary>
    ''' Builds the form in the before-action of its menu, so the default handling of that menu still
    ''' follows.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then

            Dim oForm As SAPbouiCOM.Form
            Dim FormID As Integer

            ' The layout comes from the embedded resource named by docFormXml;
            ' FormCreate_AddFields also receives the database connection.
            oForm = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Superusers keep the modes defined in the layout. Other users get all modes only when
            ' Get_FormRight returns "F"; anyone else starts in OK mode with the supported modes
            ' limited to view plus one more flag.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("MPS_OURT", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else

            End If
            ' Defaults are written while the form is still hidden, and only then is it shown.
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub


#End Region

#Region "函数"
    ''' <summary>
    ''' Stamps the header with today's date from Get_NowDate(Connection) as U_PrtDate and the
    ''' logged-in user as U_DocUser, and sets report type "A010" for printing.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim strToday As String = Get_NowDate(Connection)
        Dim strDocUser As String = SboApplication.Company.UserName
        Dim strData As String = ""
        Dim strActivity As String = ""
        ' Errors while setting the defaults are swallowed; the Finally still unfreezes the form.
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A010"
            Set_ItemValue_DBS("U_PrtDate", oForm, strToday, "@SJ_OURT", "WL_XL")
            Set_ItemValue_DBS("U_DocUser", oForm, strDocUser, "@SJ_OURT", "WL_XL")
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

#End Region
End Class
End Namespace
