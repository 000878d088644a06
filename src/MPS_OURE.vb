' Drives an SAP Business One UI form for a receipt booked against outsourced dispatch documents,
' with header data source @SJ_MMSOURE and line data source @SJ_MMSOURE1. Lines arrive from a
' choose-from-list on OutDoc, which copies every line of the chosen dispatch document from
' @SJ_MMSOUDE1. The FromZCOut and FromFXOut buttons open child selection forms for the same
' purpose. When item 1 is clicked in add mode, ItemEvent validates the lines and gathers SQL
' UPDATE statements into OnlyStr. Those statements run in the ITEM_PRESSED branch only after the
' add succeeded, raising received and reported quantities. Menu_Cancel runs the reverse updates
' and marks the header cancelled, and Set_FormData reapplies add-mode defaults at creation, on the
' Add menu and after each add.
Imports System.IO
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports PublicClass
Namespace MMS
Public Class MPS_OURE : Inherits BaseForm

#Region "定义局部变量"

    Dim sTable As String = "" '操作表名
    Dim sCol As String = "" '要改变的字段
    ''' <summary>
    ''' Holds the batch of UPDATE statements built while validating an add. It is reset at the start
    ''' of each before-action click on item 1 and cleared again if that validation throws. It is
    ''' executed only in the after-action ITEM_PRESSED branch, when the add succeeded in add mode.
    ''' </summary>
    Dim OnlyStr As String = ""  '定义要执行的SQL语句

    ''' <summary>
    ''' Last item clicked on this form. The FORM_CLOSE branch lets a close through without asking
    ''' only when this is "2", and resets it after a confirmed close.
    ''' </summary>
    Dim spValItemUID As String = "" '装载事件中操作的itemuid

    Public Shared sCardCode As String

#End Region

    ''' <summary>
    ''' 转义SQL语句中的字符串值
    ''' </summary>
    ''' <param name="sValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SqlStr(ByVal sValue As String) As String
        ' Nothing becomes an empty string, so callers can concatenate the result without a check.
        If sValue Is Nothing Then Return ""
        ' Each single quote is doubled so the value stays inside a quoted SQL literal, e.g. ab'c
        ' becomes ab''c.
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' 活动窗体改变出现              改表单号
    ''' </summary>
    ''' <param name="BOInfo"></param>
    ''' <remarks></remarks>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Uses the active form rather than a passed one, so the layout key is taken from whichever
        ' form is on top.
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' The layout key is the DocEntry item's text. Any failure reading it is swallowed and
            ' leaves the key unset.
            BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
        Catch ex1 As Exception
        End Try
    End Sub

#Region "事件触发"
    ''' <summary>
    ''' 项目事件
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' While a child selection form registered for this form in Form_ModuleHas is open, the
        ' event is marked not to bubble and focus goes to the child. The rest of this handler
        ' still runs for the event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim sSql As String
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim oDtDetail As SAPbouiCOM.DBDataSource
                    Dim row As Integer
                    Dim oDtNow As DataRow()
                    ' The matrix is fetched for every choose-from-list event, so this form must
                    ' hold an item named Mat.
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "OutDoc" Then
                            Try
                                ' Copies the DocEntry of the selected row; a failed lookup leaves
                                ' OutDoc as it was, and the exception is ignored.
                                oForm.Items.Item("OutDoc").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                            Catch ex As Exception
                            End Try
                            If Trim(oForm.Items.Item("OutDoc").Specific.string) <> "" Then
                                ' Returns one row per line of the chosen dispatch document. ISNULL
                                ' with '' on a date yields 1900-01-01, which style 112 renders as
                                ' 19000101, so the CASE turns a missing date into an empty string.
                                sSql = " SELECT T0.DocEntry 委外单号, 
      T0.lineId 委外单行号, 
 	   ISNULL(T0.U_SGDoc,'') 施工单, 
 	   ISNULL(T0.U_DocType,'') 工单类型, 
 	   ISNULL(T0.U_WODoc,'') 生产订单, 
 	   ISNULL(T0.U_SalesDoc,'') 销售订单, 
 	   ISNULL(T0.U_SalesLine,'') 销售订单行, 
 	   ISNULL(T0.U_ItemCode,'') 物料代码, 
 	   ISNULL(T0.U_ItemName,'') 物料描述, 
 	   ISNULL(T0.U_RTCode,'') 工艺代码, 
 	   ISNULL(T0.U_RTName,'') 工艺描述, 
 	   ISNULL(T0.U_OPCode,'') 工序代码, 
 	   ISNULL(T0.U_OPName,'') 工序描述, 
 	   ISNULL(T0.U_SQty,0) 加工数量, 
 	   ISNULL(T1.U_FeeQty,0) 施工单已报工数量, 
 	   ISNULL(T0.U_NOutQty,0) 委外单发货数量, 
 	   ISNULL(T0.U_HNInQty,0) 委外单已收货数量, 
 	   ISNULL(T0.U_CardCode,'') 供应商代码, 
 	   ISNULL(T0.U_CardName,'') 供应商名称, 
 	   CASE convert(nvarchar(10),ISNULL(T0.U_DocDueDate,'') ,112) WHEN '19000101' THEN '' ELSE convert(nvarchar(10),ISNULL(T0.U_DocDueDate,'') ,112) END 明细表计划交货日期,  
 	   CASE convert(nvarchar(10),ISNULL(T2.U_DocDueDate,'') ,112) WHEN '19000101' THEN '' ELSE convert(nvarchar(10),ISNULL(T2.U_DocDueDate,'') ,112) END 主表计划交货日期  
 FROM [@SJ_MMSOUDE1] T0 LEFT JOIN [@SJ_MMSDSPH] T1 ON T0.U_WODoc = T1.DocEntry 
    LEFT JOIN [@SJ_MMSOUDE] T2 ON T0.DocEntry = T2.DocEntry 
 WHERE T0.DocEntry ='" & SqlStr(Trim(oForm.Items.Item("OutDoc").Specific.string)) & "'"

                                oDtNow = Get_DataRow(sSql, Connection, "")
                                oDtDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                                ' Fetched rows replace rather than extend the current lines, and
                                ' the detail data source is emptied even when the query returns
                                ' nothing.
                                oDtDetail.Clear()
                                If oDtNow.Length > 0 Then
                                    Dim sNowDate As Integer
                                    ' Today's date from the server, written below into every
                                    ' line's U_NowDueDate.
                                    sNowDate = Get_NowDate(Connection)
                                    ' The header due date comes from the first row's T2 date;
                                    ' every row joins the same T2 header through its DocEntry, so
                                    ' any row would give the same value.
                                    oForm.Items.Item("DocDueDate").Specific.string = oDtNow(0)("主表计划交货日期")
                                    For row = 0 To oDtNow.Length - 1
                                        oDtDetail.InsertRecord(row)
                                        oDtDetail.SetValue("VisOrder", row, row + 1)
                                        oDtDetail.SetValue("U_OutDoc", row, oDtNow(row)("委外单号"))
                                        oDtDetail.SetValue("U_OutLine", row, oDtNow(row)("委外单行号"))
                                        oDtDetail.SetValue("U_SGDoc", row, oDtNow(row)("施工单"))
                                        oDtDetail.SetValue("U_DocType", row, oDtNow(row)("工单类型"))
                                        oDtDetail.SetValue("U_WODoc", row, oDtNow(row)("生产订单"))
                                        oDtDetail.SetValue("U_SalesDoc", row, oDtNow(row)("销售订单"))
                                        oDtDetail.SetValue("U_SalesLine", row, oDtNow(row)("销售订单行"))
                                        oDtDetail.SetValue("U_ItemCode", row, oDtNow(row)("物料代码"))
                                        oDtDetail.SetValue("U_ItemName", row, oDtNow(row)("物料描述"))
                                        oDtDetail.SetValue("U_RTCode", row, oDtNow(row)("工艺代码"))
                                        oDtDetail.SetValue("U_RTName", row, oDtNow(row)("工艺描述"))
                                        oDtDetail.SetValue("U_OPCode", row, oDtNow(row)("工序代码"))
                                        oDtDetail.SetValue("U_OPName", row, oDtNow(row)("工序描述"))
                                        oDtDetail.SetValue("U_SQty", row, oDtNow(row)("加工数量"))
                                        ' The dispatch sheet's reported quantity (T1.U_FeeQty)
                                        ' fills the line's U_HInQty column.
                                        oDtDetail.SetValue("U_HInQty", row, oDtNow(row)("施工单已报工数量"))
                                        oDtDetail.SetValue("U_NOutQty", row, oDtNow(row)("委外单发货数量"))
                                        oDtDetail.SetValue("U_HNInQty", row, oDtNow(row)("委外单已收货数量"))
                                        oDtDetail.SetValue("U_CardCode", row, oDtNow(row)("供应商代码"))
                                        oDtDetail.SetValue("U_CardName", row, oDtNow(row)("供应商名称"))
                                        oDtDetail.SetValue("U_NowDueDate", row, sNowDate)
                                        ' A line with no planned date keeps whatever default the
                                        ' data source gives U_DocDueDate.
                                        If oDtNow(row)("明细表计划交货日期") <> "" Then
                                            oDtDetail.SetValue("U_DocDueDate", row, oDtNow(row)("明细表计划交货日期"))
                                        End If
                                    Next
                                End If
                            End If
                            ' Runs even when OutDoc is empty, so the matrix reflects the data
                            ' source after every pick.
                            oMatrix.LoadFromDataSource()
                        ElseIf pVal.ItemUID = "CardCode" Then '供应商编码
                            If pVal.BeforeAction = False Then
                                Try
                                    ' Code and name are copied in separate Try blocks, so a
                                    ' failure reading one still lets the other be set.
                                    oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception
                                End Try
                                Try
                                    oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                Case BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' Stretches the RECT frame to enclose the matrix: RECT.Left 5, Mat.Left 10
                        ' and Mat.Width 500 give width 10 - 5 + 500 + 5 = 510, a 5-pixel margin on
                        ' the right.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                        ' Same calculation vertically, leaving a 10-pixel margin below the matrix.
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                    End If
                Case BoEventTypes.et_CLICK
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim oSoDoc As SAPbouiCOM.DBDataSource   '定义单头数据集
                    oMatrix = oForm.Items.Item("Mat").Specific
                    oSoDoc = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE")
                    ' Recorded on every click, before and after action, so FORM_CLOSE can tell
                    ' whether the close came from item 2.
                    spValItemUID = pVal.ItemUID
                    If spValItemUID = "1" Then
                        Dim oHash As Collections.Hashtable
                        oHash = New Collections.Hashtable
                        Dim sMsgSql As String = ""
                        Dim sSuccSql As String = ""
                        If pVal.BeforeAction = True Then
                            ' Cleared up front so statements from an earlier, rejected attempt are
                            ' never executed.
                            OnlyStr = ""
                            ' Existing receipts cannot be edited; statements are only built in add
                            ' mode.
                            If (oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then
                                SboApplication.SetStatusBarMessage("不允许更新数据！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            ElseIf (oForm.Mode = BoFormMode.fm_ADD_MODE) Then
                                '检查客户是否已经输入
                                If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("请选择供应商编码！", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                End If
                                ' Rows whose U_OutDoc is blank are removed first, so the empty
                                ' check and the loop see only real lines.
                                Menu_Del_MatErrRow("Mat", "@SJ_MMSOURE1", oForm, "U_OutDoc", "", "", "")
                                If oMatrix.VisualRowCount = 0 Then
                                    SboApplication.SetStatusBarMessage("不允许添加空数据！", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Return
                                Else
                                    ' Matrix rows are 1-based. Rows with an empty SGDoc are passed
                                    ' over entirely, with no checks and no statements.
                                    For i As Integer = 1 To oMatrix.VisualRowCount
                                        If Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string) <> "" Then  '施工单不为空 
                                            '检查所录入的行是否重复
                                            If oHash.ContainsKey(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string)) = False Then
                                                oHash.Add(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string), Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(i).Specific.string))
                                                '整理将要执行的语句，将要在成功后执行
                                                If Trim(oSoDoc.GetValue("U_OutType", 0)) = "B" Then  '返修发货单
                                                    OnlyStr += " UpDate [@SJ_MMSDSPH] SET U_RepaWkQty = ISNULL(U_RepaWkQty,0) + " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & ",U_WIPQty = ISNULL(U_WIPQty,0) - " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "'"
                                                Else
                                                    OnlyStr += " UpDate [@SJ_MMSDSPH] SET U_FeeQty = ISNULL(U_FeeQty,0) + " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & ",U_WIPQty = ISNULL(U_WIPQty,0) - " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "'"

                                                End If
                                            Else   '如果所录入的行重复
                                                SboApplication.SetStatusBarMessage("行号-【" & oHash(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string)) & "】与【" & Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(i).Specific.string) & "】所录入的发货单行数据重复，请检查!", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Return
                                            End If '检查所录入的行是否重复
                                            '检查收货数量要大于零
                                            If oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string = 0 Then
                                                SboApplication.SetStatusBarMessage("委外发货单-【" & Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string) & "】 行-【" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string) & "】本次收货数量不能为0！", BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Return
                                            End If
                                            '检查所录入的数据是否超数
                                            sMsgSql = "SELECT ISNULL(U_NOutQty,0)-ISNULL(U_HInQty,0) FROM [@SJ_MMSOUDE1] WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string)) & "' AND LineId = '" & SqlStr(Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string)) & "'"
                                            Dim oMsgList As DataRow()
                                            oMsgList = Get_DataRow(sMsgSql, Connection, "")
                                            If oMsgList.Length > 0 Then
                                                ' An empty NInQty counts as 0 in this comparison.
                                                If oMsgList(0)(0) < IIf(Trim(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) = "", 0, oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) Then
                                                    SboApplication.SetStatusBarMessage("行号-【" & Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(i).Specific.string) & "】所录入的委外数量超出剩余收货数量【" & oMsgList(0)(0) & "】，请检查!", BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Return
                                                End If
                                                ' Adds this receipt to the dispatch line's received
                                                ' total, the same column the overrun check
                                                ' subtracts, so the next receipt sees less
                                                ' remaining.
                                                sSuccSql += " UpDate [@SJ_MMSOUDE1] SET U_HInQty = ISNULL(U_HInQty,0) + " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry =  '" & SqlStr(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string)) & "' And LineId = '" & SqlStr(Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string)) & "'"
                                            End If  '所录入的委外收货已经超数

                                        End If  '行为完整行
                                    Next '如果无错误行，所有行循环完毕
                                End If '当前无空数据行
                                ' In the batch, the sheet updates come first and the dispatch-line
                                ' updates follow.
                                OnlyStr = OnlyStr & sSuccSql
                            End If '如果不是UPDATE模式
                        End If '如果是BEFOREACTION
                    ElseIf spValItemUID = "FromZCOut" Then  '从正常发货单选择
                        '添加子窗体 在本窗体中选择发货单
                        If pVal.BeforeAction = False Then
                            ' Lines may only be picked into a new document.
                            If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            '检查客户是否已经输入
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("请选择供应商编码！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            Dim sCard As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                            Dim oNewForm As SAPbouiCOM.Form
                            oNewForm = PublicClass.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外收货_正常发货单选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            ' Both directions are registered: parent to child here, which makes
                            ' ItemEvent redirect focus to the child, and child to parent in
                            ' Module_FormModuleHas.
                            Form_ModuleHas.Add(pVal.FormUID, oNewForm.UniqueID) '将新建窗体
                            Module_FormModuleHas.Add(oNewForm.UniqueID, pVal.FormUID)

                            oForm = oNewForm
                            ' The supplier code is handed to the child through its CardCode user
                            ' data source.
                            oForm.DataSources.UserDataSources.Item("CardCode").Value = sCard

                        End If ' pval.beforeaction
                    ElseIf spValItemUID = "FromFXOut" Then  '从返修发货单选择
                        If pVal.BeforeAction = False Then
                            If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                            '检查客户是否已经输入
                            If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                SboApplication.SetStatusBarMessage("请选择客户编码！", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Return
                            End If

                            Dim sCard As String = Trim(oForm.Items.Item("CardCode").Specific.string)
                            Dim oNewForm As SAPbouiCOM.Form
                            ' Same flow as FromZCOut, but it opens the repair-dispatch selection
                            ' form.
                            oNewForm = PublicClass.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外收货_返修发货单选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, oNewForm.UniqueID) '将新建窗体
                            Module_FormModuleHas.Add(oNewForm.UniqueID, pVal.FormUID)

                            oForm = oNewForm
                            oForm.DataSources.UserDataSources.Item("CardCode").Value = sCard

                        End If
                    End If
                Case BoEventTypes.et_ITEM_PRESSED
                    ' Runs only once the add has succeeded, so the collected statements touch the
                    ' database only for a saved receipt.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
                        ' The form remains in add mode after a successful add, which is what this
                        ' check relies on.
                        If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                            If OnlyStr <> "" Then
                                ' The whole batch goes to PublicFun.RecordSet in a single call.
                                PublicFun.RecordSet(OnlyStr, Connection, "")
                            End If
                            ' Defaults are reapplied for the next entry.
                            Set_FormData(oForm)  '重新加载表单
                        End If '如果是添加模式
                    End If
                Case BoEventTypes.et_VALIDATE
                    '行数据改变后事件
                    Dim oDTDetail As SAPbouiCOM.DBDataSource
                    Dim oMatrix As SAPbouiCOM.Matrix
                    If pVal.Before_Action = False Then
                        oMatrix = oForm.Items.Item("Mat").Specific
                        ' Changing ReDate while lines exist asks before copying it into every
                        ' line's NowDueDate. Declining sets BubbleEvent False and leaves the lines
                        ' unchanged.
                        If pVal.ItemUID = "ReDate" And pVal.ItemChanged = True Then   '修改交货日期
                            If oMatrix.RowCount > 0 Then
                                If Set_MsgBox(SboApplication, SBOLanguage, "是否根据新交货日期更新现有表行，?", "Do you want to update on the new delivery date?", "是", "否", "Yes", "No") = True Then
                                    ' The freeze around the loop avoids a repaint per row.
                                    oForm.Freeze(True)
                                    For i As Integer = 1 To oMatrix.RowCount
                                        oMatrix.Columns.Item("NowDueDate").Cells.Item(i).Specific.string = oForm.Items.Item("ReDate").Specific.string
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        ElseIf pVal.ItemUID = "CardCode" And pVal.ItemChanged = True Then
                            '供应商编码已经改变
                            oDTDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                            oMatrix = oForm.Items.Item("Mat").Specific
                            Try
                                oForm.Freeze(True)
                                oDTDetail.Clear()
                                oMatrix.Clear()
                            Catch ex As Exception
                            Finally
                                ' Finally releases the freeze even if clearing fails.
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ItemUID = "Mat" Then '如果改变的是单身,求行总计
                            If pVal.ColUID = "NInQty" And pVal.ItemChanged = True Then  '本次收货数量
                                ' LineTotal = NInQty × PriceBefDi, e.g. 4 × 2.5 = 10. It is
                                ' written without firing another validate on LineTotal.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", oMatrix.Columns.Item("NInQty").Cells.Item(pVal.Row).Specific.string * oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)
                            End If
                            ' Any validate on Mat pushes matrix edits back to @SJ_MMSOURE1, so
                            ' later data-source reads see them.
                            oMatrix.FlushToDataSource()
                        End If
                    End If
                Case BoEventTypes.et_COMBO_SELECT
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim oSoDoc As SAPbouiCOM.DBDataSource
                    Dim oSoSubDoc As SAPbouiCOM.DBDataSource  '单身
                    oSoDoc = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE")
                    oSoSubDoc = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "OutType" And pVal.BeforeAction = False Then    '收货类型  根据不同的收货类型设置单身
                        ' Type A allows only the normal-dispatch picker and B only the repair
                        ' picker. Switching type clears all lines, because the add branch chooses
                        ' which sheet counter to raise from U_OutType.
                        If Trim(oSoDoc.GetValue("U_OutType", 0)) = "A" Then
                            Try
                                oForm.Freeze(True)
                                oForm.Items.Item("FromFXOut").Enabled = False
                                oForm.Items.Item("FromZCOut").Enabled = True
                                oSoSubDoc.Clear()         '清除单身数据
                                oMatrix.LoadFromDataSource()  '重新加载单身
                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf Trim(oSoDoc.GetValue("U_OutType", 0)) = "B" Then
                            Try
                                oForm.Freeze(True)
                                oForm.Items.Item("FromZCOut").Enabled = False
                                oForm.Items.Item("FromFXOut").Enabled = True
                                oSoSubDoc.Clear()         '清除单身数据
                                oMatrix.LoadFromDataSource()  '重新加载单身
                            Catch ex As Exception
                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If
                Case BoEventTypes.et_MATRIX_LINK_PRESSED '关联按钮点击事件
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim sSql As String
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" Then
                        ' SGDoc and OutDoc open their documents by DocNum and then click F1.
                        ' RTCode and OPCode open master data only after a query confirms the code
                        ' exists.
                        If pVal.ColUID = "SGDoc" And pVal.BeforeAction = False Then
                            '根据本行所选择施工单载入施工单窗体
                            If oMatrix.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Dim oNewForm As SAPbouiCOM.Form
                                ' The cell text is passed as the document key, with DocNum as the
                                ' item searched on.
                                oNewForm = PublicClass.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.生产施工单.xml"), oMatrix.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string, FormCount, "", "DocNum")
                                oForm = oNewForm
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OutDoc" And pVal.BeforeAction = False Then
                            '根据本行所选择委外发货单载入委外发货窗体
                            If oMatrix.Columns.Item("OutDoc").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Dim oNewForm As SAPbouiCOM.Form
                                oNewForm = PublicClass.FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.委外发货.xml"), oMatrix.Columns.Item("OutDoc").Cells.Item(pVal.Row).Specific.string, FormCount, "", "DocNum")
                                oForm = oNewForm
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "RTCode" And pVal.BeforeAction = False Then  '工艺代码
                            '根据本行所选择工艺代码载入标准工艺卡窗体
                            sSql = " select Code from [@SJ_MMSROUM] where Code = '" & SqlStr(oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            ' RecordSet is assigned the DataRow array here; an empty result means
                            ' the code is not found and nothing opens.
                            RecordSet = Get_DataRow(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                Dim oNewForm As SAPbouiCOM.Form
                                oNewForm = PublicClass.FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.标准工艺卡.xml"), RecordSet(0)(0), FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                                oForm = oNewForm
                                oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OPCode" And pVal.BeforeAction = False Then   '工序代码
                            '根据本行所选择工序代码载入工序资源设置窗体
                            sSql = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlStr(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = Get_DataRow(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                Dim oNewForm As SAPbouiCOM.Form
                                oNewForm = PublicClass.FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                                oForm = oNewForm
                                oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oForm.Visible = True
                            End If
                        End If
                    End If
                    '定义事件完毕
                Case BoEventTypes.et_FORM_CLOSE
                    ' Only a close not started through item 2 is intercepted. BubbleEvent False
                    ' stops it, and the user is asked.
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            oForm.Visible = True
                            If SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消", "") = 1 Then
                                oForm.Visible = False
                                ' Hides the form, then closes it through item 2. That click sets
                                ' spValItemUID to "2" in the click branch, so this check lets the
                                ' second close pass.
                                oForm.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown on the status bar; an error while validating
            ' an add also stops the add and discards the collected statements.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If pVal.EventType = BoEventTypes.et_CLICK AndAlso pVal.ItemUID = "1" AndAlso pVal.BeforeAction = True Then
                BubbleEvent = False
                OnlyStr = ""
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 菜单事件
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <remarks></remarks>
    Public Overrides Sub MenuEvent(ByRef pval As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' After record navigation, both the Add and Find menus are enabled again.
        If (pval.MenuUID = "1288" Or pval.MenuUID = "1289" Or pval.MenuUID = "1290" Or pval.MenuUID = "1291") And pval.BeforeAction = False Then
            '移动到下一笔记录、下一页、最后一页、
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
        ElseIf pval.MenuUID = "1282" And pval.BeforeAction = False Then
            '添加记录【1282】
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)

            Set_FormData(oForm)
        ElseIf pval.MenuUID = "1281" And pval.BeforeAction = False Then
            '查找模式
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        ElseIf pval.MenuUID = "1293" And pval.BeforeAction = False Then
            Dim oMatrix As SAPbouiCOM.Matrix
            Dim oDT As SAPbouiCOM.DBDataSource
            Try
                oForm.Freeze(True)
                oMatrix = oForm.Items.Item("Mat").Specific
                ' Pending matrix edits are flushed first, so the compaction works on current
                ' values.
                oMatrix.FlushToDataSource()
                Dim j As Integer = 0
                oDT = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
                ' Compaction removes blank U_OutDoc records except the last one and renumbers the
                ' rest from 1. E.g. rows A, blank, B: A gets 1, the blank is removed, and B shifts
                ' to index 1 and gets 2.
                If oDT.Size > 1 Then
                    While j < oDT.Size
                        ' j stays put after a removal, because the next record shifts into index
                        ' j.
                        If j <> oDT.Size - 1 AndAlso Trim(oDT.GetValue("U_OutDoc", j)) = "" Then
                            oDT.RemoveRecord(j)
                        Else
                            oDT.SetValue("VisOrder", j, j + 1)
                            j = j + 1
                        End If
                    End While
                Else
                    ' With a single record, only index 0 is renumbered.
                    oDT.SetValue("VisOrder", j, j + 1)
                End If
                oMatrix.LoadFromDataSource()
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pval.MenuUID = "1284" Then
            '菜单取消
            '询问是否取消，如果确认取消执行取消功能过程
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Menu_Cancel(pval, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' 菜单取消功能
    ''' </summary>
    ''' <param name="pval"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Sub Menu_Cancel(ByRef pval As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oDTHead As SAPbouiCOM.DBDataSource     '单头数据集
        Dim oDTDetail As SAPbouiCOM.DBDataSource   '单身数据集
        Dim sSql As String = ""
        Dim sSoSql As String = ""
        Dim sMsgSql As String = ""
        Dim oMsgList As DataRow()
        Dim oMatrix As SAPbouiCOM.Matrix  '定义单身表格
        Dim bErrFlag As Boolean = False   '错误标记，为True时发现错误
        ' Works on the active form, so the cancel applies to whichever receipt is on top.
        oForm = SboApplication.Forms.ActiveForm
        oDTHead = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE")
        oDTDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE1")
        oMatrix = oForm.Items.Item("Mat").Specific
        ' Outside inner events the system's own cancel is suppressed. This routine performs the
        ' cancellation itself through SQL.
        If pval.InnerEvent = False Then BubbleEvent = False
        If pval.BeforeAction = True Then
            ' Only a saved, unchanged document can be cancelled.
            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            '检查状态  只有没有审批的才能取消
            If Trim(oDTHead.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDTHead.GetValue("U_Status", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("当前单据已经检验不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDTHead.GetValue("U_Status", 0)) = "O" Then
                SboApplication.SetStatusBarMessage("当前单据已经生成【采购收货-费用】不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDTHead.GetValue("U_Status", 0)) = "I" Then
                SboApplication.SetStatusBarMessage("当前单据已经生成【采购收货】不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            '判断返修数量
            sSoSql = "SELECT SUM(ISNULL(U_NBackQty,0)) FROM [@SJ_MMSOURE1] WHERE DocEntry = '" & SqlStr(Trim(oForm.Items.Item("DocEntry").Specific.String)) & "' "
            oMsgList = Get_DataRow(sSoSql, Connection, "")
            If oMsgList.Length > 0 Then
                If oMsgList(0)(0) > 0 Then
                    SboApplication.SetStatusBarMessage("当前单据已经进行退货，不允许取消!", BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
            '检查数据是否已经有收货
            Dim i As Integer
            ' Reverses what the add booked for each row with an SGDoc. The sheet counter and WIP
            ' move back, and the dispatch line's received total drops by NInQty.
            For i = 1 To oMatrix.VisualRowCount
                If Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string) <> "" Then  '施工单不为空 
                    '整理要更新的语句
                    If Trim(oDTHead.GetValue("U_OutType", 0)) = "B" Then  '返修发货单
                        sMsgSql += " UpDate [@SJ_MMSDSPH] SET U_RepaWkQty = ISNULL(U_RepaWkQty,0) - " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & ",U_WIPQty = ISNULL(U_WIPQty,0) + " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "'"
                    Else
                        sMsgSql += " UpDate [@SJ_MMSDSPH] SET U_FeeQty = ISNULL(U_FeeQty,0) - " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & ",U_WIPQty = ISNULL(U_WIPQty,0) + " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "'"
                    End If
                    sSoSql += " UpDate [@SJ_MMSOUDE1] SET U_HInQty = ISNULL(U_HInQty,0) - " & CDbl(oMatrix.Columns.Item("NInQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(i).Specific.string)) & "' And LineId = '" & SqlStr(Trim(oMatrix.Columns.Item("OutLine").Cells.Item(i).Specific.string)) & "'"
                End If  '如果是正常行
            Next i
            '取消操作
            sSql = sMsgSql & sSoSql
            If sSql <> "" Then
                Try
                    oForm.Freeze(True)
                    ' The status change is appended last, so it runs in the same batch after the
                    ' quantity reversals.
                    sSql = sSql & " UPDATE [@SJ_MMSOURE] SET U_Status = 'C' WHERE DocNum = '" & SqlStr(Trim(oForm.Items.Item("DocNum").Specific.String)) & "'"
                    PublicFun.RecordSet(sSql, Connection, "")
                    Dim sDoc As String = ""
                    sDoc = Trim(oForm.Items.Item("DocNum").Specific.String)
                    ' Reloads the document by switching to find mode and searching its DocNum, so
                    ' the form shows the stored status.
                    oForm.Mode = BoFormMode.fm_FIND_MODE
                    oForm.Items.Item("DocNum").Specific.String = sDoc
                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '查找
                    SboApplication.SetStatusBarMessage("单据取消成功!", BoMessageTime.bmt_Short, False)
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Short, True)
                Finally
                    oForm.Freeze(False)
                End Try
            Else
                If bErrFlag = False Then
                    '执行该过程时，单据的所有内容已经保存到单头单身对象中
                    '所以该处操作仅操作对象数据，不处理界面数据
                    Try
                        oForm.Freeze(True)
                        ' This path marks the header cancelled without any quantity reversal.
                        sMsgSql = " UPDATE [@SJ_MMSOURE] SET U_Status = 'C' WHERE DocNum = '" & SqlStr(Trim(oForm.Items.Item("DocNum").Specific.String)) & "'"
                        PublicFun.RecordSet(sMsgSql, Connection, "")
                        Dim sDoc As String = ""
                        sDoc = Trim(oForm.Items.Item("DocNum").Specific.String)
                        oForm.Mode = BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Specific.String = sDoc
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '查找
                        SboApplication.SetStatusBarMessage("单据取消成功!", BoMessageTime.bmt_Short, False)
                    Catch ex As Exception
                        SboApplication.SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Short, True)
                    Finally
                        oForm.Freeze(False)
                    End Try

                End If
            End If
        End If
    End Sub
#End Region
#Region "表单操作"
    ''' <summary>
    ''' 通过菜单打开表单
    ''' </summary>
    ''' <param name="pval"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <param name="docFormXml"></param>
    ''' <param name="bModule"></param>
    ''' <remarks></remarks>
    Public Sub MenuEvent_FormCreate(ByRef pval As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXMLDom As New XmlDocument
        If pval.BeforeAction = True Then
            ' The form is built from the embedded resource named by docFormXml.
            oForm = PublicClass.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)
            SetAdministration(oForm, Connection)
            ' Non-superusers need right F on MPS_OUDE to get every mode and the add defaults;
            ' other users get only the OK and Find modes.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                '用户没有系统管理员权限
                If Get_FormRight("MPS_OUDE", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' 载入表单数据
    ''' </summary>
    ''' <param name="oForm"></param>
    ''' <remarks></remarks>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDT As SAPbouiCOM.DBDataSource
        ' The freeze covers all default writes, so the form repaints once.
        oForm.Freeze(True)
        oMatrix = oForm.Items.Item("Mat").Specific
        oDT = oForm.DataSources.DBDataSources.Item("@SJ_MMSOURE")
        '设置单头默认数据
        Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
        Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        oForm.ReportType = "A015"
        ' Type A matches FromFXOut being disabled below, the same pairing the OutType combo
        ' handler sets.
        oDT.SetValue("U_OutType", 0, "A")
        oForm.Items.Item("ReDate").Specific.string = 0
        oForm.Items.Item("FromFXOut").Enabled = False
        ' Focus lands on CardCode, the first value the add checks require.
        oForm.Items.Item("CardCode").Click()
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' 设置窗体锁定
    ''' </summary>
    ''' <param name="bBoolean"></param>
    ''' <param name="oForm"></param>
    ''' <remarks></remarks>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            ' Focus moves to WL_XL before Mat's Enabled state changes, as the UI API will not
            ' disable the item that has focus.
            oForm.Items.Item("WL_XL").Click()
            oForm.Items.Item("Mat").Enabled = bBoolean
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")
        Dim oForm As SAPbouiCOM.Form
        Dim objXmlDoc As New XmlDocument
        Dim oSR As StreamReader
        Dim sFile As String
        oSR = New StreamReader(FileStream)
        sFile = oSR.ReadToEnd()
        objXmlDoc.LoadXml(sFile)
        ' The form UID gets the counter as a suffix, e.g. uid X with FormCount 3 becomes X_3 and
        ' FormCount becomes 4, so repeated opens do not collide.
        Dim sDocFormID As String = objXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        objXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sDocFormID
        FormCount = FormCount + 1 '通过引用传过来的窗体数量加一
        ' LoadBatchActions creates the form from the rewritten XML, which is then fetched by that
        ' UID.
        SBO_Application.LoadBatchActions(objXmlDoc.InnerXml)
        oForm = SBO_Application.Forms.Item(sDocFormID) '从获取已加载到内存的指定窗体
        oForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sDocFormID Then
            End If
        End If
        oForm.Mode = BoFormMode.fm_FIND_MODE  '查找模式
        ' The key item is enabled just long enough to enter sDoc and press item 1 to search. It is
        ' then disabled again so the shown key cannot be edited.
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular) '查找
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)
        oForm.Visible = True
    End Sub

#End Region
End Class
End Namespace
