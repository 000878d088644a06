' The code runs an SAP Business One UI form for documents stored in the @SJ_BPSR header table, and
' turns approved matrix rows into business-partner special prices through the DI API.
' FormDataEvent runs after a record is loaded or added. ItemEvent handles clicks, choose-from-list
' picks, validation and combo changes; MenuEvent handles menu actions after they run;
' MenuEvent_FormCreate builds the form from an embedded XML resource. Set_FormData is the shared
' reset for a fresh add-mode form: it enables the editable items, stamps the date and user, leaves
' one empty matrix row and fills the currency lists. The header U_Status decides what can be
' edited: the matrix and partner fields are open only while it is 'P', and approval writes 'Y' or
' rejection writes 'R' straight to the table with SQL.
Imports SAPbouiCOM
Imports System.Xml
Imports PublicClass
Imports PublicClass.PublicFun
Namespace MMS
''' <summary>
''' ItemEvent and MenuEvent override BaseForm; FormDataEvent, LayoutKeyInfo and MenuEvent_FormCreate
''' are declared without Overrides.
''' </summary>
Public Class CALRAVEX_BPSR
    Inherits BaseForm

#Region "接收前台时间(FormDataEvent事件)"
    ''' <summary>
    ''' Acts only after the data action, when the form already shows the record that was loaded or
    ''' added, so the mode tested below is the resulting mode.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As Matrix
        Dim oDBDataSource As DBDataSource
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMatrix = oForm.Items.Item("Mat1").Specific
            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BPSR")
            ' Freeze batches the redraws of the many item changes below; the Finally unfreezes the
            ' form even when an error is swallowed by the empty Catch.
            Try
                oForm.Freeze(True)
                ' Moves focus to WL_XL before items lose their enabled state, because SAP B1 will
                ' not disable the item that holds focus.
                oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                ' Add mode gets the full reset; OK mode means a saved record is on screen, so
                ' menus, the approval button and editability are set from the user and the
                ' document status.
                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                    ' Turns the add (1282) and find (1281) menus back on, because MenuEvent turns
                    ' each one off while its own mode is in use.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    Dim sSql As String = ""

                    ' Reads the signed-in user's U_AppCP flag, counting a null flag as 'N', and
                    ' quotes the name by doubling apostrophes.
                    sSql = " SELECT ISNULL(U_AppCP,'N') FROM OUSR WHERE USER_CODE = N'" & Replace(Trim(sSysUserName), "'", "''") & "' "
                    RecordSet = Get_DataRow(sSql, Connection, "")
                    ' If no OUSR row matches, AppOK keeps its previous enabled state. Only an
                    ' exact 'N' disables it; any other value enables it.
                    If RecordSet.Length > 0 Then
                        If Trim(RecordSet(0).Item(0)) = "N" Then
                            oForm.Items.Item("AppOK").Enabled = False
                        Else
                            oForm.Items.Item("AppOK").Enabled = True
                        End If
                    End If
                    '如果是已批准的单子，那么不需要重新生成
                    If Trim(oDBDataSource.GetValue("U_Status", 0)) = "P" Then
                        ' These are the same items Set_FormData enables, so a status-'P' document
                        ' stays editable exactly like a new one. Any other status, including 'Y'
                        ' and 'R', locks them all.
                        oForm.Items.Item("Mat1").Enabled = True
                        oForm.Items.Item("CardCode").Enabled = True
                        oForm.Items.Item("CardName").Enabled = True
                        oForm.Items.Item("PricList").Enabled = True
                        oForm.Items.Item("Currency").Enabled = True
                        oForm.Items.Item("Discount").Enabled = True
                        oForm.Items.Item("SDate").Enabled = True
                    Else
                        oForm.Items.Item("Mat1").Enabled = False
                        oForm.Items.Item("CardCode").Enabled = False
                        oForm.Items.Item("CardName").Enabled = False
                        oForm.Items.Item("PricList").Enabled = False
                        oForm.Items.Item("Currency").Enabled = False
                        oForm.Items.Item("Discount").Enabled = False
                        oForm.Items.Item("SDate").Enabled = False
                    End If
                End If
                ' Runs in every mode reached here, so DocDate is locked even right after
                ' Set_FormData has stamped it in add mode.
                oForm.Items.Item("DocType").Enabled = False
                oForm.Items.Item("DocDate").Enabled = False

            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Single dispatcher keyed on event type; each branch checks BeforeAction and ItemUID itself,
    ''' and unmatched combinations fall through the empty Else branches.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sSql As String
        Dim Rs As DataRow()
        Dim oMatrix As Matrix
        Dim oDBDataSource1, oDBDataSource As DBDataSource
        Dim sSql11 As String = ""
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    ' Stretches the RECT frame to enclose the matrix with a 5-pixel margin. With
                    ' RECT.Left 10, Mat1.Left 20 and Mat1.Width 500, the width is 20 - 10 + 500 +
                    ' 5 = 515, so the right edge lands at 525. Height runs from 5 above TCardCode
                    ' to 10 below the bottom of Date.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                    oForm.Items.Item("RECT").Top = oForm.Items.Item("TCardCode").Top - 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Date").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Date").Height + 10
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' The load button works only in add mode, so loaded rows always end up in a new
                ' document.
                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "DataLoad" Then
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_XQGX1")
                    ' Picks batches whose ExpDate is on or before the current time; a batch with a
                    ' null ExpDate fails the comparison and is left out. The suggested expiry adds
                    ' the item's U_WarPeriod days, with null counted as 0: an item with
                    ' U_WarPeriod 30 gets ExpDate plus 30 days.
                    sSql = "select	t0.AbsEntry as [AbsEntry], 
		t0.ItemCode as [物料编码], 
		t0.ItemName as [物料描述], 
		t0.DistNumber as [批次编号], 
		t0.MnfDate  as [制造日期], 
		t0.InDate as [准入日期], 
		t0.ExpDate as [过期日期], 
		DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate) as [建议过期日期] 
from  OBTN t0  
	inner join OITM t1 on t0.ItemCode = t1.ItemCode  
where t0.ExpDate <= GETDATE() "
                    Rs = Get_DataRow(sSql, Connection, "")
                    If Rs.Length > 0 Then
                        Try
                            oForm.Freeze(True)
                            ' Clearing first and then inserting at index i, in result order, keeps
                            ' record i matched to result row i; VisOrder is the 1-based position.
                            oDBDataSource.Clear()
                            For i As Int32 = 0 To Rs.Count - 1
                                oDBDataSource.InsertRecord(i)
                                oDBDataSource.SetValue("VisOrder", i, (i + 1).ToString)

                                oDBDataSource.SetValue("U_AbsEntry", i, Rs(i).Item("AbsEntry"))
                                oDBDataSource.SetValue("U_ItemCode", i, Rs(i).Item("物料编码"))
                                oDBDataSource.SetValue("U_ItemName", i, Rs(i).Item("物料描述"))
                                oDBDataSource.SetValue("U_DistNumber", i, Rs(i).Item("批次编号"))
                                ' Dates go in as yyyyMMdd, the text form DBDataSource.SetValue
                                ' accepts for date fields. A null date is skipped, so that field
                                ' keeps the inserted record's default.
                                If IsDBNull(Rs(i).Item("制造日期")) = False Then
                                    oDBDataSource.SetValue("U_MnfDate", i, CDate(Rs(i).Item("制造日期")).ToString("yyyyMMdd"))
                                End If
                                If IsDBNull(Rs(i).Item("准入日期")) = False Then
                                    oDBDataSource.SetValue("U_InDate", i, CDate(Rs(i).Item("准入日期")).ToString("yyyyMMdd"))
                                End If
                                If IsDBNull(Rs(i).Item("过期日期")) = False Then
                                    oDBDataSource.SetValue("U_ExpDate", i, CDate(Rs(i).Item("过期日期")).ToString("yyyyMMdd"))
                                End If
                                If IsDBNull(Rs(i).Item("建议过期日期")) = False Then
                                    oDBDataSource.SetValue("U_PExpDate", i, CDate(Rs(i).Item("建议过期日期")).ToString("yyyyMMdd"))
                                End If
                                oDBDataSource.SetValue("U_Remark", i, "")
                            Next
                            ' The matrix is refreshed only after every record is set. On any
                            ' exception both the data source and the matrix are cleared, so a
                            ' partial list is never shown.
                            oMatrix.LoadFromDataSource()
                            SboApplication.SetStatusBarMessage("数据加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            oDBDataSource.Clear()
                            oMatrix.Clear()
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    Else
                        ' An empty result also wipes rows that were already on screen.
                        oDBDataSource.Clear()
                        oMatrix.Clear()
                        SboApplication.SetStatusBarMessage("由于选择标准的原因，未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                    End If
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "AppOK" AndAlso oForm.Items.Item("AppOK").Enabled = True Then
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    '判断状态是否已更新,是的话中止操作
                    sSql = "SELECT TOP 1 1 FROM [@SJ_BPSR] WHERE ISNULL(U_Status,'P') <> 'P' AND DocEntry  = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' "
                    Rs = Get_DataRow(sSql, Connection, "")
                    If Rs.Length > 0 Then
                        SboApplication.SetStatusBarMessage("已请的单据不能进行次操作，操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If


                    ' MessageBox returns the 1-based number of the pressed button: 1 approves, 2
                    ' rejects, and anything else (the third button) cancels.
                    Dim action As Integer = SboApplication.MessageBox("您对当前单据的审批决定是:  " & vbLf + vbLf + " ", 1, "批准并生效", "拒绝", "取消")
                    If action = 1 Then

                        '切换公司链接
                        SetCompany(True, SboApplication, SboCompany)
                        SboApplication.SetStatusBarMessage("开始更新业务伙伴特殊价格，请稍等……!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Dim bpCode As String = Trim(oForm.Items.Item("CardCode").Specific.String)
                        Dim isExistSPrice As Boolean = False
                        ' One SpecialPrices object is reused for all rows; GetByKey reloads it for
                        ' each row, or leaves it for a fresh Add when no match exists.
                        Dim sapSPrice As SAPbobsCOM.SpecialPrices = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oSpecialPrices)

                        sSql = "select top 1 1 from OSPP where CardCode = '" + Replace(bpCode, "'", "''") + "'"
                        Rs = Get_DataRow(sSql, Connection, "")
                        If Rs.Length > 0 Then
                            isExistSPrice = True
                        Else
                            isExistSPrice = False
                        End If

                        oMatrix = oForm.Items.Item("Mat1").Specific
                        sSql = ""
                        ' Matrix rows are 1-based. Rows with an empty ItemCode or SDate are
                        ' skipped, which includes the trailing blank row the matrix keeps for
                        ' entry.
                        For i As Integer = 1 To oMatrix.VisualRowCount
                            SboApplication.SetStatusBarMessage("正在批准并生成业务伙伴价格……! 进度[" + i.ToString + "/" + oMatrix.VisualRowCount.ToString + "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) <> "" AndAlso Trim(oMatrix.Columns.Item("SDate").Cells.Item(i).Specific.String) <> "" Then
                                ' GetByKey(item, partner) returning False means this item/partner
                                ' pair has no special price yet, so the row is added; otherwise
                                ' the loaded price is overwritten. Both paths set discount 0,
                                ' price list 0, the row's currency and the NPrice cell text.
                                If sapSPrice.GetByKey(Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String), bpCode) = False Then
                                    sapSPrice.CardCode = bpCode
                                    sapSPrice.Currency = Trim(oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Selected.Value)

                                    sapSPrice.DiscountPercent = 0
                                    sapSPrice.ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String)
                                    sapSPrice.Price = oMatrix.Columns.Item("NPrice").Cells.Item(i).Specific.String
                                    sapSPrice.PriceListNum = 0
                                    '添加价格
                                    If sapSPrice.Add() <> 0 Then
                                        Dim errCode As Integer
                                        Dim errMsg As String = ""
                                        SboCompany.GetLastError(errCode, errMsg)
                                        Dim key As String = ""
                                        SboApplication.MessageBox("批准并成成业务伙伴特殊价格 失败！ - " + errMsg, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        ' The header is marked 'Y' after each successful row;
                                        ' repeating the same update for later rows changes nothing
                                        ' further.
                                        sSql = "update [@SJ_BPSR] set u_status = 'Y' WHERE docentry  = '" + Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") + "'"
                                        PublicFun.RecordSet(sSql, Connection, "")
                                        SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If
                                Else

                                    sapSPrice.CardCode = bpCode
                                    sapSPrice.Currency = Trim(oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Selected.Value)
                                    sapSPrice.DiscountPercent = 0
                                    sapSPrice.ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String)
                                    sapSPrice.Price = oMatrix.Columns.Item("NPrice").Cells.Item(i).Specific.String
                                    sapSPrice.PriceListNum = 0
                                    '更新价格
                                    If sapSPrice.Update() <> 0 Then
                                        Dim errCode As Integer
                                        Dim errMsg As String = ""
                                        SboCompany.GetLastError(errCode, errMsg)
                                        Dim key As String = ""
                                        SboApplication.MessageBox("批准并成成业务伙伴特殊价格 失败！ - " + errMsg, 1, "Ok", "", "")
                                        Exit Sub
                                    Else
                                        sSql = "update [@SJ_BPSR] set u_status = 'Y' WHERE docentry  = '" + Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") + "'"
                                        PublicFun.RecordSet(sSql, Connection, "")
                                        SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    End If

                                End If
                                sSql = sSql + "'" + Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.String) + "',"
                            End If
                        Next

                        Try
                            ' Reached only when every row either succeeded or was skipped; a
                            ' failing row exits earlier.
                            SboApplication.ActivateMenuItem(1304)
                            SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage("Err - " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End Try

                    ElseIf action = 2 Then
                        ' Rejection only writes 'R' to the header and leaves special prices
                        ' untouched.
                        sSql = "update [@SJ_BPSR] set u_status ='R' where docentry = '" + Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") + "'"
                        Try
                            PublicFun.RecordSet(sSql, Connection, "")
                        Catch ex As Exception
                            SboApplication.ActivateMenuItem(1304)
                            SboApplication.SetStatusBarMessage("执行拒绝操作失败,请重新打开单据! - " + ex.Message & "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End Try
                        SboApplication.ActivateMenuItem(1304)
                        SboApplication.SetStatusBarMessage("审批完成，执行操作[拒绝]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                    Else
                        BubbleEvent = False : Exit Sub
                    End If
                ElseIf pVal.BeforeAction = True AndAlso pVal.ItemUID = "1" Then
                    If Trim(oForm.Items.Item("Status").Specific.Selected.Value) = "Y" Then
                        SboApplication.SetStatusBarMessage("已请单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                    Else
                    End If
                Else
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' After a business-partner pick from either the CardCode or the CardName list, all
                ' three header fields are filled from the first selected row. Each field has its
                ' own Try, so a failure on one does not block the others.
                If pVal.BeforeAction = False And pVal.ItemUID = "CardCode" Then
                    Try
                        oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                    Catch Ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardName").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                    Catch Ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardType").Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardType", 0), BoSearchKey.psk_ByValue)
                    Catch Ex As Exception
                    End Try
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "CardName" Then
                    Try
                        oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                    Catch Ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardName").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                    Catch Ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardType").Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardType", 0), BoSearchKey.psk_ByValue)
                    Catch Ex As Exception
                    End Try
                ElseIf pVal.ItemUID = "Mat1" AndAlso pVal.BeforeAction = False Then
                    ' The matrix pick writes into @SJ_BPSR1. pVal.Row is 1-based and the data
                    ' source is 0-based, hence Row - 1.
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BPSR1")
                    If pVal.ColUID = "ItemCode" Then
                        ' Flushing first copies edits typed into other rows into the data source,
                        ' so the LoadFromDataSource at the end does not overwrite them.
                        oMatrix.FlushToDataSource()
                        Try
                            oDBDataSource.SetValue("U_ItemCode", pVal.Row - 1, Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0))
                        Catch ex As Exception
                        End Try
                        Try
                            oDBDataSource.SetValue("U_ItemName", pVal.Row - 1, Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0))
                        Catch ex As Exception
                        End Try
                        ' Once the last record holds an item code, a blank record is appended so
                        ' there is always an empty row to pick into.
                        If Trim(oDBDataSource.GetValue("U_ItemCode", oDBDataSource.Size - 1)) <> "" Then
                            oDBDataSource.InsertRecord(oDBDataSource.Size)
                        End If
                        Dim i As Int32 = 0
                        If oDBDataSource.Size > 1 Then
                            ' Compacts the list: blank records are removed except the last one,
                            ' and i is not advanced after a removal because the next record shifts
                            ' into slot i. Survivors get 1-based VisOrder and a blank LineId.
                            ' Example: [A, blank, B, blank] becomes [A, B, blank] with VisOrder 1,
                            ' 2, 3.
                            While i < oDBDataSource.Size
                                If i <> oDBDataSource.Size - 1 AndAlso Trim(oDBDataSource.GetValue("U_ItemCode", i)) = "" Then
                                    oDBDataSource.RemoveRecord(i)
                                Else
                                    oDBDataSource.SetValue("VisOrder", i, i + 1)
                                    oDBDataSource.SetValue("LineId", i, "")
                                    i = i + 1
                                End If
                            End While
                        ElseIf oDBDataSource.Size = 1 Then
                            oDBDataSource.SetValue("VisOrder", 0, 1)
                            oDBDataSource.SetValue("LineId", 0, "")
                        End If
                        oMatrix.LoadFromDataSource()

                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "Mat1-000" Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' A changed ItemCode in the "Mat1-000" item adds one matrix row, but only if
                    ' the matrix already has rows.
                    If pVal.ColUID = "ItemCode" And pVal.ItemChanged = True Then
                        If oMatrix.VisualRowCount > 0 Then
                            oMatrix.AddRow(1)
                        End If
                    End If
                ElseIf pVal.BeforeAction = False AndAlso pVal.ItemUID = "SDate" And pVal.ItemChanged = True Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否将表头日期更新到行日期?", "Do you want to go?", "是", "否", "Yes", "No") Then
                        GlobalObject.SboApplication.SetStatusBarMessage("开始刷新!", BoMessageTime.bmt_Short, False)
                        Try
                            oForm.Freeze(True)
                            For i As Integer = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("SDate").Cells.Item(i).Specific.string = oForm.Items.Item("SDate").Specific.string
                            Next
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                        GlobalObject.SboApplication.SetStatusBarMessage("刷新结束!", BoMessageTime.bmt_Short, False)
                    Else
                        ' Declining leaves the row dates as they were.
                        BubbleEvent = False
                        Exit Sub
                    End If

                Else
                End If

            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                ' The matrix is fetched for every combo event, before or after the action and for
                ' any item.
                oMatrix = oForm.Items.Item("Mat1").Specific
                If pVal.BeforeAction = False And pVal.ItemUID = "Currency" Then
                    If Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否将表头货币更新到行货币?", "Do you want to go?", "是", "否", "Yes", "No") Then
                        GlobalObject.SboApplication.SetStatusBarMessage("开始刷新!", BoMessageTime.bmt_Short, False)
                        Try
                            oForm.Freeze(True)
                            For i As Integer = 1 To oMatrix.RowCount
                                ' Each row's currency combo is set by value from the header combo.
                                ' The row list holds the OCRN codes added in Set_FormData, so any
                                ' header code also added there can be matched.
                                oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Select(Trim(oForm.Items.Item("Currency").Specific.Selected.Value), BoSearchKey.psk_ByValue)
                            Next
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                        GlobalObject.SboApplication.SetStatusBarMessage("刷新结束!", BoMessageTime.bmt_Short, False)
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If

                Else
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Uses ActiveForm rather than a form UID, so it acts on whichever form has focus when the menu
    ''' fires.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        Try
            ' After any of the menus 1288 to 1291, add and find are re-enabled; in OK mode DocNum
            ' and Status are locked; and the form returns to pane 1.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then

                Try
                    oForm.Freeze(True)
                    oForm.EnableMenu("1282", True) '添加
                    oForm.EnableMenu("1281", True) '查找
                    If oForm.Mode = BoFormMode.fm_OK_MODE Then '确定模式下
                        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("Status").Enabled = False

                    End If
                    oForm.PaneLevel = 1

                Catch Ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try


                '单据模式下

            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                Try
                    oForm.Freeze(True)
                    oForm.EnableMenu("1282", False) '添加
                    oForm.EnableMenu("1281", True) '查找

                    Set_FormData(oForm)
                    If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("Status").Enabled = False
                    End If

                Catch Ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try

            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                Try
                    oForm.Freeze(True)
                    oForm.EnableMenu("1282", True) '添加
                    oForm.EnableMenu("1281", False) '查找
                    If oForm.Mode = BoFormMode.fm_FIND_MODE Then
                        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("Status").Enabled = True
                    End If
                Catch Ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try
            End If

        Catch ex As Exception
            ' Inner handlers swallow their errors; only an error outside them reaches here, and
            ' the full exception text goes to the status bar.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' The layout key becomes the trimmed DocEntry text of the active form, so a printed layout is
    ''' tied to the document on screen.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub

    ''' <summary>
    ''' Works only in the before-action pass. It builds the form from the embedded resource named by
    ''' docFormXml, applies the user's rights, and then shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXMLDoc As XmlDocument = New XmlDocument
        If pVal.BeforeAction Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")

            ' Superusers go straight to the add-mode reset. Other users get every mode plus the
            ' reset when Get_FormRight returns "F"; otherwise the form opens in OK mode with only
            ' view and find allowed.
            If Not PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                If Get_FormRight("CALRAVEX_BPSR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    ' The BoAutoFormMode values are separate flag bits, so adding afm_Find to
                    ' afm_View combines the two.
                    oForm.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Puts the form into a fresh-entry state. It enables the same items FormDataEvent locks for
    ''' non-'P' documents, stamps today's date as yyyyMMdd and the current user, and focuses
    ''' CardCode.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As Matrix
        Dim SqlStr As String = ""
        oMatrix = oForm.Items.Item("Mat1").Specific
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A005"
            oForm.Items.Item("Mat1").Enabled = True
            oForm.Items.Item("CardCode").Enabled = True
            oForm.Items.Item("CardName").Enabled = True
            oForm.Items.Item("PricList").Enabled = True
            oForm.Items.Item("Currency").Enabled = True
            oForm.Items.Item("Discount").Enabled = True
            oForm.Items.Item("SDate").Enabled = True
            oForm.Items.Item("DocDate").Specific.String = Date.Now.ToString("yyyyMMdd")
            oForm.Items.Item("DocUser").Specific.String = Trim(SboApplication.Company.UserName)

            oForm.Items.Item("CardCode").Click(BoCellClickType.ct_Regular)

            ' Clears the matrix and leaves one empty row to enter the first item into.
            oMatrix.Clear()
            oMatrix.AddRow()

            SqlStr = "select CurrCode from OCRN "
            Dim Rs As DataRow() = Get_DataRow(SqlStr, Connection, "")
            If Rs.Length > 0 Then
                ' Every OCRN currency code is added to both the header combo and the matrix
                ' column. Each Add has its own Try, so a failed Add, such as a code already listed
                ' from an earlier call, skips only that code.
                For i As Integer = 0 To Rs.Length - 1
                    Try
                        oForm.Items.Item("Currency").Specific.ValidValues.Add(Trim(Rs(i).Item(0)), Trim(Rs(i).Item(0)))
                    Catch ex As Exception
                    End Try
                    Try
                        oMatrix.Columns.Item("Currency").ValidValues.Add(Trim(Rs(i).Item(0)), Trim(Rs(i).Item(0)))

                    Catch ex As Exception
                    End Try
                Next
            End If
            ' Writes the single empty row into the matrix's bound data source, so later
            ' FlushToDataSource/LoadFromDataSource cycles start from one record.
            oMatrix.FlushToDataSource()
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
            ' The form is made visible in the Finally, so it appears even when an earlier step
            ' failed.
            oForm.Visible = True
        End Try
    End Sub
End Class
End Namespace
