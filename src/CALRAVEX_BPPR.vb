' Runs a user-defined form for business-partner special-price documents, with the header in
' @SJ_BPPR and the lines in the matrix Mat1, through the SAP Business One UI and DI APIs.
' MenuEvent_FormCreate builds the form from an embedded XML resource and, depending on the user's
' rights, prepares it through Set_FormData. FormDataEvent and MenuEvent then lock or unlock fields
' by form mode and by the header U_Status, where 'P' is the only status that leaves the document
' editable. ItemEvent handles matrix entry, copies the header currency and date down to the rows,
' and runs the approval button. Approving writes each filled row as a DI SpecialPrices record and
' sets U_Status to 'Y'; rejecting sets it to 'R'. Queries go through Get_DataRow and
' PublicFun.RecordSet on the shared Connection, and quotes are doubled in every user value spliced
' into SQL.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml
Imports PublicClass
Namespace MMS
Public Class CALRAVEX_BPPR
    Inherits BaseForm

    ''' <summary>
    ''' Acts only after the data event, once the record is on the form. Add mode gets a fresh
    ''' Set_FormData setup. OK mode gets the approval-right check and the status-based field
    ''' locking. The whole body runs under Freeze, and the Finally always unfreezes, even when the
    ''' empty Catch swallows an error.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
            Dim oDBDataSource As SAPbouiCOM.DBDataSource
            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BPPR")
            Try
                oForm.Freeze(True)
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    Dim sSql As String = ""
                    ' ISNULL maps a missing U_AppSP to 'N', so a user without the flag is treated
                    ' as having no approval right. If the user code has no OUSR row at all, the
                    ' length check below skips the branch and AppOK keeps whatever enabled state
                    ' it already had.
                    sSql = "SELECT ISNULL(U_AppSP,'N') FROM OUSR WHERE USER_CODE = N'" & Replace(Trim(sSysUserName), "'", "''") & "' "
                    RecordSet = Get_DataRow(sSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        If Trim(RecordSet(0)(0)) = "N" Then
                            oForm.Items.Item("AppOK").Enabled = False
                        Else
                            oForm.Items.Item("AppOK").Enabled = True
                        End If
                    End If
                    '判断单据状态来定义 可编辑字段
                    If Trim(oDBDataSource.GetValue("U_Status", 0)) = "P" Then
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

                    ' DocType and DocDate are locked in OK mode whatever the status is.
                    oForm.Items.Item("DocType").Enabled = False
                    oForm.Items.Item("DocDate").Enabled = False
                End If
                ' Runs in every mode after the branch above: the matrix stays editable in add mode
                ' and for a pending document, and is disabled otherwise.
                oForm.Items.Item("Mat1").Enabled = oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse Trim(oDBDataSource.GetValue("U_Status", 0)) = "P"
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Dispatches every item event for the form on pVal.EventType. Most branches act only after the
    ''' action (BeforeAction False). The branch for item "1" is the exception: it runs before the
    ''' action so that it can cancel the save.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSql As String = ""
        Dim oData() As DataRow
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDBDataSource As DBDataSource
        Dim oDBDataSource1 As DBDataSource
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                oForm = SboApplication.Forms.Item(FormUID)
                If Not pVal.BeforeAction And oForm.Visible = True Then
                    ' Stretches RECT to 5 px past the matrix's right edge. For example, with
                    ' RECT.Left 5, Mat1.Left 10 and Mat1.Width 600, the width is 10 - 5 + 600 + 5
                    ' = 610. The height likewise ends 10 px below the Date item, and the top sits
                    ' 5 px above TCardCode.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                    oForm.Items.Item("RECT").Top = oForm.Items.Item("TCardCode").Top - 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Date").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Date").Height + 10
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                '加载数据
                If pVal.BeforeAction = False And pVal.ItemUID = "DataLoad" Then
                    ' Loading is refused outside add mode, so existing documents are never
                    ' overwritten by the batch query.
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                        SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    oDBDataSource1 = oForm.DataSources.DBDataSources.Item("@SJ_XQGX1")
                    ' Selects every batch (OBTN joined to OITM) whose ExpDate is today or earlier.
                    ' The suggested expiry is ExpDate moved forward by the item's U_WarPeriod
                    ' days; for example, a U_WarPeriod of 30 adds 30 days, and a null U_WarPeriod
                    ' adds 0. The Chinese aliases are the keys read back from each DataRow below.
                    sSql = "select" & vbTab & "t0.AbsEntry as [AbsEntry], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.ItemCode as [物料编码], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.ItemName as [物料描述], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.DistNumber as [批次编号], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.MnfDate  as [制造日期], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.InDate as [准入日期], " & vbLf
                    sSql = sSql & vbTab & vbTab & "t0.ExpDate as [过期日期], " & vbLf
                    sSql = sSql & vbTab & vbTab & "DATEADD(DAY,isnull(t1.U_WarPeriod,0),t0.ExpDate) as [建议过期日期] " & vbLf
                    sSql = sSql & "from  OBTN t0  " & vbLf
                    sSql = sSql & vbTab & "inner join OITM t1 on t0.ItemCode = t1.ItemCode  " & vbLf
                    sSql = sSql & "where t0.ExpDate <= GETDATE() "
                    oData = Get_DataRow(sSql, Connection, "")
                    If oData.Length > 0 Then

                        Try
                            oForm.Freeze(True)
                            ' The data source is cleared first, so each load replaces earlier rows
                            ' rather than appending to them. VisOrder is set to i + 1 because
                            ' data-source records start at 0 while the visible order starts at 1.
                            oDBDataSource1.Clear()
                            For i = 0 To oData.Count - 1
                                oDBDataSource1.InsertRecord(i)
                                oDBDataSource1.SetValue("VisOrder", i, (i + 1).ToString)
                                oDBDataSource1.SetValue("U_AbsEntry", i, oData(i)("AbsEntry"))
                                oDBDataSource1.SetValue("U_ItemCode", i, oData(i)("物料编码"))
                                oDBDataSource1.SetValue("U_ItemName", i, oData(i)("物料描述"))
                                oDBDataSource1.SetValue("U_DistNumber", i, oData(i)("批次编号"))
                                ' Each date is written as yyyyMMdd only when the column is not
                                ' NULL. A batch with no manufacture date, for example, leaves
                                ' U_MnfDate at whatever InsertRecord put there.
                                If Not IsDBNull(oData(i)("制造日期")) Then
                                    oDBDataSource1.SetValue("U_MnfDate", i, CDate(oData(i)("制造日期")).ToString("yyyyMMdd"))
                                End If

                                If Not IsDBNull(oData(i)("准入日期")) Then
                                    oDBDataSource1.SetValue("U_InDate", i, CDate(oData(i)("准入日期")).ToString("yyyyMMdd"))
                                End If
                                If Not IsDBNull(oData(i)("过期日期")) Then
                                    oDBDataSource1.SetValue("U_ExpDate", i, CDate(oData(i)("过期日期")).ToString("yyyyMMdd"))
                                End If
                                If Not IsDBNull(oData(i)("建议过期日期")) Then
                                    oDBDataSource1.SetValue("U_PExpDate", i, CDate(oData(i)("建议过期日期")).ToString("yyyyMMdd"))
                                End If
                                oDBDataSource1.SetValue("U_Remark", i, "")
                            Next

                            ' The matrix is refreshed from the data source only after every record
                            ' is filled. If any row throws, the Catch clears both the data source
                            ' and the matrix, so a partial load is never shown.
                            oMatrix.LoadFromDataSource()
                            SboApplication.SetStatusBarMessage("数据加载完成!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            oDBDataSource1.Clear()
                            oMatrix.Clear()
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Finally
                            oForm.Freeze(False)
                        End Try
                    Else
                        ' An empty result also clears any earlier load before the message is
                        ' shown.
                        oDBDataSource1.Clear()
                        oMatrix.Clear()
                        SboApplication.SetStatusBarMessage("由于选择标准的原因，未找到数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                    End If
                    '批准
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "AppOK" Then
                    ' A disabled AppOK (the user lacks U_AppSP) makes the click do nothing at all.
                    If oForm.Items.Item("AppOK").Enabled = False Then
                        Exit Select
                    End If
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' Re-reads the status from the database rather than from the form, so a
                    ' document that has already been approved or rejected is stopped here even if
                    ' the form still shows it as pending.
                    sSql = "SELECT TOP 1 1 FROM [@SJ_BPPR] WHERE ISNULL(U_Status,'P') <> 'P' AND DocEntry  = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "' "
                    oData = Get_DataRow(sSql, Connection, "")
                    If oData.Length > 0 Then
                        SboApplication.SetStatusBarMessage("已请的单据不能进行次操作，操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    Dim iSMsg As New Integer
                    ' The three buttons return 1 for approve, 2 for reject and 3 for cancel. Any
                    ' other value is handled like cancel.
                    iSMsg = SboApplication.MessageBox("您对当前单据的审批决定是:  " & vbLf & vbLf & " ", 1, "批准并生效", "拒绝", "取消")

                    If iSMsg = 1 Then
                        ' SetCompany is called with True before any DI object is created from
                        ' SboCompany below.
                        SetCompany(True, SboApplication, SboCompany)
                        SboApplication.SetStatusBarMessage("开始更新价格，请稍等……!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Dim sCardCode As String = Trim(oForm.Items.Item("CardCode").Specific.String)
                        Dim bIsUpDate As Boolean = False
                        Dim oBP As SpecialPrices
                        Dim sql As String
                        oBP = SboCompany.GetBusinessObject(BoObjectTypes.oSpecialPrices)
                        ' bIsUpDate records whether the partner already has any special price in
                        ' OSPP.
                        sql = "select top 1 1 from OSPP where CardCode = '" & Replace(sCardCode, "'", "''") & "'"
                        oData = Get_DataRow(sql, Connection, "")
                        If oData.Length > 0 Then
                            bIsUpDate = True
                        Else
                            bIsUpDate = False
                        End If

                        oMatrix = oForm.Items.Item("Mat1").Specific
                        sSql = ""
                        Dim iRows As Integer
                        ' Loops over visible matrix rows, which start at 1. Rows with an empty
                        ' ItemCode or an empty SDate are skipped entirely and create no price.
                        iRows = oMatrix.VisualRowCount
                        For i As Integer = 1 To iRows
                            SboApplication.SetStatusBarMessage("正在批准并生成业务伙伴价格……! 进度[" & i.ToString & "/" & oMatrix.VisualRowCount.ToString & "]", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            If Not Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String) = "" Then
                                If Not Trim(oMatrix.Columns.Item("SDate").Cells.Item(i).Specific.String) = "" Then
                                    ' GetByKey on the item and partner decides the path. If no
                                    ' special price exists, a new one is filled and added. If one
                                    ' exists, it is removed and then re-added with the row's
                                    ' currency and NPrice, so the row values replace the old
                                    ' record.
                                    If Not oBP.GetByKey(Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String), sCardCode) Then
                                        oBP.CardCode = sCardCode
                                        oBP.Currency = Trim(oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Selected.Value)
                                        oBP.DiscountPercent = 0
                                        oBP.ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String)

                                        ' Price takes the cell's display string. DiscountPercent
                                        ' and PriceListNum are set to 0 on both paths.
                                        oBP.Price = oMatrix.Columns.Item("NPrice").Cells.Item(i).Specific.String
                                        oBP.PriceListNum = 0
                                        ' A failed Add shows the DI error text and returns at
                                        ' once, so the rows after it are not processed and the
                                        ' refresh at the end of the loop is skipped. Each
                                        ' successful Add sets the header U_Status to 'Y'.
                                        If oBP.Add <> 0 Then
                                            Dim errCode As Integer
                                            Dim errMsg As String = ""
                                            SboCompany.GetLastError(errCode, errMsg)
                                            Dim errCode2 As String = ""
                                            SboApplication.MessageBox("批准并成成业务伙伴特殊价格 失败！ - " & errMsg, 1, "Ok")
                                            Return
                                        Else
                                            sSql = "update [@SJ_BPPR] set u_status = 'Y' WHERE docentry  = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                            PublicFun.RecordSet(sSql, Connection, "")
                                            SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        End If
                                    Else
                                        oBP.Remove()
                                        oBP.CardCode = sCardCode
                                        oBP.Currency = Trim(oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Selected.Value)
                                        oBP.DiscountPercent = 0
                                        oBP.ItemCode = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(i).Specific.String)

                                        oBP.Price = oMatrix.Columns.Item("NPrice").Cells.Item(i).Specific.String
                                        oBP.PriceListNum = 0
                                        If oBP.Add <> 0 Then
                                            Dim errCode As Integer
                                            Dim errMsg As String = ""
                                            SboCompany.GetLastError(errCode, errMsg)
                                            Dim errCode2 As String = ""
                                            SboApplication.MessageBox("批准并成成业务伙伴特殊价格 失败！ - " & errMsg, 1, "Ok")
                                            Return
                                        Else
                                            sSql = "update [@SJ_BPPR] set u_status = 'Y' WHERE docentry  = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                                            PublicFun.RecordSet(sSql, Connection, "")
                                            SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        End If

                                    End If
                                    sSql = sSql & "'" & Trim(oMatrix.Columns.Item("LineId").Cells.Item(i).Specific.String) & "',"
                                End If
                            End If
                        Next
                        Try
                            ' The menu activation after the loop runs inside its own Try, so an
                            ' error there is only shown on the status bar.
                            SboApplication.ActivateMenuItem("1304")
                            SboApplication.SetStatusBarMessage("批准并成成业务伙伴特殊价格成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage("Err - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End Try
                    ElseIf iSMsg = 2 Then

                        ' Rejection changes only the header status to 'R' and creates no prices.
                        ' The same menu is activated whether or not the update throws.
                        sSql = "update [@SJ_BPPR] set u_status ='R' where docentry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                        Try
                            PublicFun.RecordSet(sSql, Connection, "")
                        Catch ex As Exception
                            SboApplication.ActivateMenuItem("1304")
                            SboApplication.SetStatusBarMessage("执行拒绝操作失败,请重新打开单据! - " & ex.Message & "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End Try
                        SboApplication.ActivateMenuItem("1304")
                        SboApplication.SetStatusBarMessage("审批完成，执行操作[拒绝]!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                    ElseIf iSMsg = 3 Then
                        ' Cancel, or a closed box, sets BubbleEvent False and changes nothing.
                        BubbleEvent = False
                    Else
                        BubbleEvent = False
                    End If
                    '更新单据
                ElseIf pVal.BeforeAction = True And pVal.ItemUID = "1" And oForm.Mode <> BoFormMode.fm_FIND_MODE Then
                    ' Before-action check on the form's Status combo. Setting BubbleEvent to False
                    ' cancels the save of any document not in status 'P'. In find mode the combo
                    ' is a search value, so Find is not checked.
                    If Trim(oForm.Items.Item("Status").Specific.Selected.Value) <> "P" Then
                        SboApplication.SetStatusBarMessage("已请单据不允许更新!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' Choosing from either the CardCode or the CardName list fills all three partner
                ' fields. Each assignment sits in its own Try, so a value that cannot be read or
                ' set does not stop the others. CardType is selected by value in its combo.
                If pVal.BeforeAction = False And pVal.ItemUID = "CardCode" Then
                    Try
                        oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardName").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardType").Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardType", 0), BoSearchKey.psk_ByValue)
                    Catch ex As Exception
                    End Try
                ElseIf pVal.BeforeAction = False And pVal.ItemUID = "CardName" Then
                    Try
                        oForm.Items.Item("CardCode").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                    Catch ex As Exception
                    End Try

                    Try
                        oForm.Items.Item("CardName").Specific.String = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                    Catch ex As Exception
                    End Try
                    Try
                        oForm.Items.Item("CardType").Specific.Select(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardType", 0), BoSearchKey.psk_ByValue)
                    Catch ex As Exception
                    End Try
                ElseIf pVal.ItemUID = "Mat1" Then

                    If pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_BPPR1")
                        If pVal.ColUID = "ItemCode" Then
                            ' Flushes the matrix first, so any typing the user has not yet saved
                            ' is in the data source before a row is written and the matrix is
                            ' reloaded. pVal.Row is 1-based and data-source records are 0-based,
                            ' hence Row - 1.
                            oMatrix.FlushToDataSource()
                            Try
                                oDBDataSource.SetValue("U_ItemCode", pVal.Row - 1, Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0))
                            Catch ex As Exception
                            End Try
                            Try

                                oDBDataSource.SetValue("U_ItemName", pVal.Row - 1, Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0))
                            Catch ex As Exception
                            End Try

                            ' Keeps exactly one empty row at the end. If the last record now has
                            ' an item code, a blank record is appended after it.
                            If Trim(oDBDataSource.GetValue("U_ItemCode", oDBDataSource.Size - 1)) <> "" Then
                                oDBDataSource.InsertRecord(oDBDataSource.Size)
                            End If
                            ' Removes blank records except the last one, then renumbers VisOrder
                            ' and clears LineId. For example, [A, blank, B] first gains a trailing
                            ' blank to become [A, blank, B, blank]. A stays at index 0 as VisOrder
                            ' 1; the blank at index 1 is removed without advancing i; B becomes
                            ' VisOrder 2; the final blank becomes VisOrder 3.
                            Dim i As Integer = 0
                            If oDBDataSource.Size > 1 Then
                                Do While i < oDBDataSource.Size
                                    If i <> oDBDataSource.Size - 1 AndAlso Trim(oDBDataSource.GetValue("U_ItemCode", i)) = "" Then
                                        oDBDataSource.RemoveRecord(i)
                                    Else
                                        oDBDataSource.SetValue("VisOrder", i, i + 1)
                                        oDBDataSource.SetValue("LineId", i, "")
                                        i = i + 1
                                    End If
                                Loop
                            ElseIf oDBDataSource.Size = 1 Then
                                oDBDataSource.SetValue("VisOrder", 0, 1)
                                oDBDataSource.SetValue("LineId", 0, "")
                            End If
                            oMatrix.LoadFromDataSource()
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                ' After a changed ItemCode in the column validated as "Mat1-000", one row is
                ' appended to the matrix whenever it already has rows.
                If pVal.BeforeAction = False And pVal.ItemUID = "Mat1-000" Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.ColUID = "ItemCode" And pVal.ItemChanged Then
                        If oMatrix.VisualRowCount > 0 Then
                            oMatrix.AddRow(1)
                        End If
                    End If
                ElseIf Not pVal.BeforeAction And pVal.ItemUID = "SDate" And pVal.ItemChanged Then
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' After the header SDate changes, the user is asked whether to copy it down.
                    ' Yes writes the header date string into SDate on every row up to RowCount. No
                    ' sets BubbleEvent False, and the rows keep their own dates.
                    If Set_MsgBox(SboApplication, SBOLanguage, "是否将表头日期更新到行日期?", "Do you want to go?", "是", "否", "Yes", "No") = True Then
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Try
                            oForm.Freeze(True)
                            For i = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("SDate").Cells.Item(i).Specific.string = oForm.Items.Item("SDate").Specific.string
                            Next
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)
                        End Try
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Else
                        BubbleEvent = False
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                oMatrix = oForm.Items.Item("Mat1").Specific
                ' After the header Currency changes, the user is asked the same way. Yes selects
                ' the header's value in each row's Currency combo. If a row's combo lacks that
                ' value, the loop stops and the empty Catch hides the error.
                If Not pVal.BeforeAction And pVal.ItemUID = "Currency" Then
                    If Set_MsgBox(SboApplication, SBOLanguage, "是否将表头货币更新到行货币?", "Do you want to go?", "是", "否", "Yes", "No") = True Then
                        SboApplication.SetStatusBarMessage("开始刷新!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Try
                            oForm.Freeze(True)
                            For i = 1 To oMatrix.RowCount
                                oMatrix.Columns.Item("Currency").Cells.Item(i).Specific.Select(Trim(oForm.Items.Item("Currency").Specific.Selected.Value), BoSearchKey.psk_ByValue)
                            Next
                        Catch ex As Exception

                        Finally
                            oForm.Freeze(False)
                        End Try
                        SboApplication.SetStatusBarMessage("刷新结束!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    Else
                        BubbleEvent = False
                    End If
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Works on the active form rather than on a form UID, so it relies on this form being in front
    ''' when its menus fire. Each branch acts only after the menu action, and an error anywhere in
    ''' it is shown as a medium-length status-bar message.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then   '1288 下一条记录 ，1289 上一条记录 ，1290 第一条记录 ，1291 最后条记录
                Try
                    oForm.Freeze(True)
                    ' After record navigation both menus are enabled again, and in OK mode DocNum
                    ' and Status are locked. PaneLevel is reset to 1 on every navigation.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("Status").Enabled = False
                    End If
                    oForm.PaneLevel = 1
                Catch ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try

            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then


                Try
                    oForm.Freeze(True)
                    ' After menu 1282, that menu is disabled and 1281 enabled, and the form is set
                    ' up again through Set_FormData. DocNum and Status are locked when the form
                    ' ends in add mode.
                    oForm.EnableMenu("1282", False)
                    oForm.EnableMenu("1281", True)
                    Set_FormData(oForm)
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("Status").Enabled = False
                    End If
                Catch ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try

            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then

                Try
                    oForm.Freeze(True)
                    ' After menu 1281 the enabled states are reversed. In find mode DocNum and
                    ' Status become editable.
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", False)
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("Status").Enabled = True
                    End If
                Catch ex As Exception

                Finally
                    oForm.Freeze(False)
                End Try

            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Supplies the layout key from the active form's trimmed DocEntry text, so the key follows the
    ''' document currently shown.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
    End Sub
    ''' <summary>
    ''' Acts only before the menu action. It creates the form from the embedded resource named by
    ''' docFormXml, sets modes and data according to the user's rights, then makes the form visible.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim SboForm As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
        If pVal.BeforeAction = True Then
            SboForm = FormCreate(SboApplication, _
                   System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), _
                   FormCount, "")
            ' Superusers and users whose form right for CALRAVEX_BPPR is "F" get Set_FormData
            ' (plus all modes, for the "F" case). Every other user starts in OK mode with
            ' SupportedModes set to 4 + 4 and then increased by 4, giving 12, and gets no
            ' Set_FormData.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                Dim str As String = ""
                str = Get_FormRight("CALRAVEX_BPPR", SboApplication.Company.UserName, Connection)
                If str = "F" Then
                    SboForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(SboForm)
                Else
                    SboForm.Mode = BoFormMode.fm_OK_MODE
                    SboForm.SupportedModes = 4 + 4
                    SboForm.SupportedModes += 4
                End If
            Else
                Set_FormData(SboForm)
            End If

            SboForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Prepares the form for a new document. It unlocks the header fields, stamps DocDate with
    ''' today's date as yyyyMMdd and DocUser with the current user, and leaves the matrix with a
    ''' single empty row. It also fills both currency combos from OCRN. It is shared by add mode in
    ''' FormDataEvent, by menu 1282 and by form creation.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sSql As String = ""
        Dim oData As DataRow()
        oMatrix = oForm.Items.Item("Mat1").Specific
        Try
            oForm.Freeze(True)
            oForm.ReportType = "A004"
            oForm.Items.Item("Mat1").Enabled = True
            oForm.Items.Item("CardCode").Enabled = True
            oForm.Items.Item("CardName").Enabled = True
            oForm.Items.Item("PricList").Enabled = True
            oForm.Items.Item("Currency").Enabled = True
            oForm.Items.Item("Discount").Enabled = True
            oForm.Items.Item("SDate").Enabled = True
            oForm.Items.Item("DocDate").Specific.String = Date.Now.ToString("yyyyMMdd")
            oForm.Items.Item("DocUser").Specific.String = Trim(SboApplication.Company.UserName)
            ' Clicking CardCode gives it focus, so entry starts at the partner field.
            oForm.Items.Item("CardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oMatrix.Clear()
            oMatrix.AddRow(1)
            sSql = "select CurrCode from OCRN "
            oData = Get_DataRow(sSql, Connection, "")
            If oData.Length > 0 Then
                For i = 0 To oData.Length - 1 Step 1
                    Try
                        ' The header combo and the matrix column each get every OCRN currency.
                        ' Each Add has its own Try, so a value the combo rejects, such as one
                        ' already added by an earlier call, is skipped and the loop goes on.
                        oForm.Items.Item("Currency").Specific.ValidValues.Add(Trim(oData(i)(0)), Trim(oData(i)(0)))
                    Catch ex As Exception
                    End Try
                    Try
                        oMatrix.Columns.Item("Currency").ValidValues.Add(Trim(oData(i)(0)), Trim(oData(i)(0)))
                    Catch ex As Exception
                    End Try
                Next
            End If
            ' Flushes the one blank matrix row into the data source, so the Mat1 list handler
            ' finds a record there to fill.
            oMatrix.FlushToDataSource()
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
            ' The Finally always unfreezes the form and makes it visible, even when setup fails
            ' partway through.
            oForm.Visible = True
        End Try
    End Sub
End Class
End Namespace
