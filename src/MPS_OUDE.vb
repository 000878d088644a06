' Drives an SAP Business One form whose header is held in the @SJ_MMSOUDE data source and whose
' lines are in @SJ_MMSOUDE1. Each line comes either from a work order in @SJ_MMSDSPH (type A) or
' from a receipt line in @SJ_MMSOURE1 (type B). MenuEvent_FormCreate opens the form and
' Set_FormData seeds each new document. ItemEvent fills lines from choose-from-list pickers,
' prices them through the SJ_SetOutPrice procedure and recomputes DocTotal after each price or
' quantity edit. The add button's before pass validates rows and queues quantity updates in
' OnlyStr, which the after pass runs only if the add succeeded; Menu_Cancel reverses them, and the
' FCreate button turns the lines into one service purchase request through the DI API.
Imports System.IO
Imports System.Xml
Imports PublicClass

Namespace MMS
''' <summary>
''' Overrides ItemEvent and MenuEvent of BaseForm. OnlyStr and spValItemUID carry state from one
''' event to a later one, so both events of such a pair must reach the same instance.
''' </summary>
Public Class MPS_OUDE
    Inherits BaseForm

    Private sTable As String = ""
    Private sCol As String = ""
    Public Shared sCardCode As String
    ''' <summary>
    ''' Holds the batch of quantity-update SQL for the document being added. The before pass of the
    ''' add click clears it and refills it, and et_ITEM_PRESSED runs it only after ActionSuccess. A
    ''' failed add leaves the old text in place until the next add attempt clears it.
    ''' </summary>
    Private OnlyStr As String = ""
    ''' <summary>
    ''' Holds the UID of the last clicked item and is set on every et_CLICK in either pass.
    ''' et_FORM_CLOSE asks for confirmation unless it is "2", and clears it once the user confirms.
    ''' </summary>
    Private spValItemUID As String = ""

    ''' <summary>
    ''' Runs the same body whatever the event type or pass, and reads only FormUID from
    ''' BusinessObjectInfo. It ends with FromSGDoc, FromOutRe and the matrix disabled, so a
    ''' displayed document can't be refilled or edited, which matches the veto on saves in update
    ''' mode.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim ofm, Ofm_Up As SAPbouiCOM.Form
        Dim Mat As SAPbouiCOM.Matrix
        Dim oChoose As SAPbouiCOM.DataTable
        Dim DtH, DtD As SAPbouiCOM.DBDataSource
        Dim y As Integer
        Dim x As Integer
        Dim sSQL As String
        Dim arrDtH() As DataRow, arrDtD() As DataRow, arrDtM() As DataRow

        ofm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

        Mat = ofm.Items.Item("Mat").Specific

        '基本档主表
        DtH = ofm.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
        ' Errors are swallowed here, and Finally unfreezes the form so a failure can't leave it
        ' frozen.
        Try
            ofm.Freeze(True)
            ' Moves focus to WL_XL before the items below are disabled; SetItemStatus makes the
            ' same click before it changes Mat.Enabled.
            ofm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' Set_FormData re-seeds defaults and enables Mat and FromSGDoc, but the statements
            ' after this If disable them again, so every path leaves both pickers and the matrix
            ' disabled.
            If ofm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                Set_FormData(ofm)
            ElseIf ofm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                ' A loaded document gets menus 1282 and 1281 re-enabled; MenuEvent later disables
                ' one of them at a time.
                ofm.EnableMenu("1282", True)
                ofm.EnableMenu("1281", True)
            End If
            ofm.Items.Item("FromSGDoc").Enabled = False
            ofm.Items.Item("FromOutRe").Enabled = False
            ofm.Items.Item("Mat").Enabled = False
        Catch ex As Exception

        Finally
            ofm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the layout key from the trimmed DocEntry text of whichever form is active. If that form
    ''' has no DocEntry item, the error is ignored and LayoutKey keeps its previous value.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim ofm As SAPbouiCOM.Form
        '报表布局更改后响应

        ofm = SboApplication.Forms.ActiveForm
        '注意：单头布局的LayoutKey = 单据主键，multi或者header+row布局，需要加上明细行主键，格式：单据主键+"00"+行号
        '要确保LayoutKey和显示的数据能过一一对应！
        Try
            BOInfo.LayoutKey = Trim(CType(ofm.Items.Item("DocEntry").Specific, SAPbouiCOM.EditText).String)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches item events by event type, and each branch checks ItemUID and BeforeAction
    ''' itself. Before-pass branches veto by setting BubbleEvent = False. Any exception falls to the
    ''' outer Catch, which shows it and also vetoes the before pass of the add click.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim orform, Ofm_Call, ofm_Up As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim arrDtH(), arrDtD(), arrDtP(), arrDtM() As DataRow
        Dim Mat As SAPbouiCOM.Matrix
        Dim DtH, DtD As SAPbouiCOM.DBDataSource
        Dim strSql As String = "", strSql2 As String
        Dim kk, Cy As Integer
        Dim pVal_row As Integer
        Dim sSQL, spRowItemUID As String
        Dim dValidTo_Max As Date
        Dim blnIsHas As Boolean = True
        Dim strCardCode As String
        Dim oFound As Boolean
        Dim dMaxPrice As Double

        orform = SboApplication.Forms.Item(FormUID)

        ' 处理BO事件
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' Form_ModuleHas maps this form to a picker it opened. While an entry exists, every
            ' event here is cancelled and the picker is brought to the front, but the Select Case
            ' below still runs for the event.
            BubbleEvent = False  '取消继续处理事件。取消传递到SBO。
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                ' Picker results are copied only in the after pass. Each cell write has its own
                ' Try, so a missing column or value skips that cell and the rest are still filled.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    Mat = orform.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                        If pVal.ColUID = "CardCode" Then
                            Try
                                ' A partner picked in the CardCode column fills that row's code
                                ' and name from Get_CHOOSE_FROM_LIST_Value with index 0.
                                Mat.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "CardCode", 0) '业务伙伴代码
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "CardName", 0) '业务伙伴名称	
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ColUID = "SGDoc" Then
                            Try
                                ' Picking a work order puts its DocEntry in SGDoc and copies its
                                ' U_ fields into the row. DocType is written with
                                ' SetCellWithoutValidation, so writing it fires no validate event
                                ' for that cell.
                                Mat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "DocEntry", 0) '主键	
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.SetCellWithoutValidation(pVal.Row, "DocType", Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_DocType", 0))
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("WODoc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_WODoc", 0) '工单号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("SalesDoc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_SalesDoc", 0) '销售单号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("SalesLine").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_SalesLine", 0) '销售单行号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("SalesLine").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_SalesLine", 0) '销售单行号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_ItemCode", 0) '物料编号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_ItemName", 0) '物料名称
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_RTCode", 0) '工艺编号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("RTName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_RTName", 0) '工艺名称
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_OPCode", 0) '工序编号
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("OPName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_OPName", 0) '工序名称
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("SQty").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_SQty", 0) '委外数量
                            Catch ex As Exception

                            End Try
                            Try
                                ' OutQty shows the work order's U_PurQty, the amount already sent
                                ' out before this document.
                                Mat.Columns.Item("OutQty").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_PurQty", 0) '已委外数量
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_CardCode", 0) '供应商代码
                            Catch ex As Exception

                            End Try
                            Try
                                Mat.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_CardName", 0) '供应商名称
                            Catch ex As Exception

                            End Try
                            Try
                                ' NOutQty starts as the open quantity, U_SQty minus U_PurQty: 100
                                ' ordered with 30 already sent gives 70. If either value can't be
                                ' read or subtracted, the Try leaves the cell unchanged.
                                Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_SQty", 0) - Get_CHOOSE_FROM_LIST_Value(orform, pVal, "U_PurQty", 0) '本次委外数量
                            Catch ex As Exception

                            End Try

                            ' When the last visible row now has a work order, an empty row is
                            ' appended for the next pick. The flush copies the cell edits into DtD
                            ' first, because LoadFromDataSource would otherwise overwrite them.
                            ' VisOrder is then renumbered 1..Size, so 3 rows become 4 rows
                            ' numbered 1 to 4.
                            If Trim(Mat.Columns.Item("SGDoc").Cells.Item(Mat.VisualRowCount).Specific.string) <> "" Then
                                Mat = orform.Items.Item("Mat").Specific
                                Mat.FlushToDataSource()
                                DtD = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                                DtD.InsertRecord(DtD.Size)
                                For i As Integer = 0 To DtD.Size - 1
                                    DtD.SetValue("VisOrder", i, i + 1)
                                Next
                                Mat.LoadFromDataSource()
                            End If
                        End If

                    ElseIf pVal.ItemUID = "CardCode" AndAlso pVal.BeforeAction = False Then

                        Try
                            ' The header partner picker fills the header CardCode and CardName;
                            ' FromSGDoc and FromOutRe later hand that code on to their pickers.
                            orform.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "CardCode", 0) '业务伙伴代码
                        Catch ex As Exception

                        End Try
                        Try
                            orform.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(orform, pVal, "CardName", 0) '业务伙伴名称	
                        Catch ex As Exception

                        End Try

                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE

                    '得到目前打开的窗体
                    orform = SboApplication.Forms.Item(FormUID)
                    ' Stretches the RECT frame around the matrix with 5 of margin on the right and
                    ' 10 at the bottom. With RECT.Left 10, Mat.Left 20 and Mat.Width 500, the
                    ' width becomes 20 - 10 + 500 + 5 = 515.
                    If pVal.BeforeAction = False And orform.Visible = True Then
                        orform.Items.Item("RECT").Width = orform.Items.Item("Mat").Left - orform.Items.Item("RECT").Left + orform.Items.Item("Mat").Width + 5

                        orform.Items.Item("RECT").Height = orform.Items.Item("Mat").Top - orform.Items.Item("RECT").Top + orform.Items.Item("Mat").Height + 10

                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK

                    ' Recorded before any branch runs, so a click on item 2 is already stored when
                    ' the close it triggers reaches et_FORM_CLOSE.
                    spValItemUID = pVal.ItemUID
                    Mat = orform.Items.Item("Mat").Specific

                    DtH = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
                    ' FromSGDoc responds only when the header type is A and the button is enabled.
                    ' The before pass vetoes outside add mode. The after pass opens the work-order
                    ' picker from an embedded resource, links it to this form and passes the
                    ' header CardCode into the picker's CardCode user data source.
                    If pVal.ItemUID = "FromSGDoc" AndAlso Trim(DtH.GetValue("U_OutType", 0)) = "A" AndAlso orform.Items.Item(pVal.ItemUID).Enabled = True Then
                        If pVal.BeforeAction = True Then
                            If orform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            Dim sCardCode As String = Trim(orform.Items.Item("CardCode").Specific.string)
                            Ofm_Call = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.委外发货_施工单选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            ' The link is stored both ways: Form_ModuleHas from this form to the
                            ' picker, which makes the check at the top of this method redirect
                            ' events, and Module_FormModuleHas from the picker back to this form.
                            Form_ModuleHas.Add(pVal.FormUID, Ofm_Call.UniqueID)
                            Module_FormModuleHas.Add(Ofm_Call.UniqueID, pVal.FormUID)
                            Ofm_Call.DataSources.UserDataSources.Item("CardCode").Value = sCardCode

                        End If

                    ElseIf pVal.ItemUID = "FromOutRe" AndAlso Trim(DtH.GetValue("U_OutType", 0)) = "B" AndAlso orform.Items.Item(pVal.ItemUID).Enabled = True Then
                        If pVal.BeforeAction = True Then
                            If orform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            Dim sCardCode As String = Trim(orform.Items.Item("CardCode").Specific.string)
                            Ofm_Call = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.委外发货_收货单选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            Form_ModuleHas.Add(pVal.FormUID, Ofm_Call.UniqueID)
                            Module_FormModuleHas.Add(Ofm_Call.UniqueID, pVal.FormUID)
                            Ofm_Call.DataSources.UserDataSources.Item("CardCode").Value = sCardCode

                        End If
                    ElseIf pVal.ItemUID = "FCreate" And pVal.BeforeAction = False AndAlso orform.Items.Item(pVal.ItemUID).Enabled = True Then

                        Dim oPurRequest As SAPbobsCOM.Documents
                        Dim iPRNo As Double = 0
                        Mat = orform.Items.Item("Mat").Specific

                        Dim oPRNO As Double = 0
                        Dim sPRNo As String = ""
                        Dim sPR As String = "(",
                oHasPR As New Hashtable

                        DtD = orform.DataSources.DBDataSources.Add("@SJ_MMSOUDE")

                        '创建采购申请单
                        SetCompany(True, SboApplication, SboCompany)

                        oPurRequest = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseRequest)
                        oPurRequest.BPL_IDAssignedToInvoice = CInt("1")
                        ' DocDate and TaxDate both take the header DocDate text, and DocDueDate
                        ' and RequriedDate both take DocDueDate. The EditText strings are
                        ' converted implicitly to dates.
                        oPurRequest.DocDate = CType(orform.Items.Item("DocDate").Specific, SAPbouiCOM.EditText).String '单据日期 - 过帐日期
                        oPurRequest.TaxDate = CType(orform.Items.Item("DocDate").Specific, SAPbouiCOM.EditText).String '单据日期 - 凭证日期
                        oPurRequest.DocDueDate = CType(orform.Items.Item("DocDueDate").Specific, SAPbouiCOM.EditText).String '单据日期 - 结束日期
                        oPurRequest.RequriedDate = CType(orform.Items.Item("DocDueDate").Specific, SAPbouiCOM.EditText).String '单据日期 - 最迟需求到货日期

                        ' As a service document, its lines carry a description and amounts instead
                        ' of item codes, and the row data is kept in user fields.
                        oPurRequest.DocType = SAPbobsCOM.BoDocumentTypes.dDocument_Service '单据类型
                        oPurRequest.Comments = "基于 委外订单编号: " & Trim(orform.Items.Item("DocNum").Specific.string)

                        ' Collects the row LineIds as a quoted SQL list that starts with an empty
                        ' entry: rows with LineId 1 and 2 give ('','1','2').
                        Dim OPRStr As String = "(''"
                        Dim IsPur As Boolean = False
                        For i As Integer = 1 To Mat.RowCount
                            SboApplication.SetStatusBarMessage("正在采购申请第 " & i & " 行", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            OPRStr = OPRStr & ",'" & Trim(Mat.Columns.Item("LineId").Cells.Item(i).Specific.string) & "'"
                            ' The service description joins the row's item code and operation
                            ' name.
                            oPurRequest.Lines.ItemDescription = "物料编号：" & Trim(Mat.Columns.Item("ItemCode").Cells.Item(i).Specific.string) & " - 工序：" & Trim(Mat.Columns.Item("OPName").Cells.Item(i).Specific.string) & " 外协加工"
                            oPurRequest.Lines.UserFields.Fields.Item("U_Price").Value = CDbl(Trim(Mat.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string))
                            oPurRequest.Lines.UserFields.Fields.Item("U_PriceAfVAT").Value = CDbl(Trim(Mat.Columns.Item("PriceBefDi").Cells.Item(i).Specific.string))
                            ' Price and LineTotal both receive the row's LineTotal, and the unit
                            ' price goes only into U_Price and U_PriceAfVAT. A row of 70 at 2.5
                            ' gives 175 in Price and LineTotal and 2.5 in the two user fields.
                            oPurRequest.Lines.Price = Trim(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.LineTotal = Trim(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_NOutQty").Value = Trim(Mat.Columns.Item("NOutQty").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_SGDoc").Value = Trim(Mat.Columns.Item("SGDoc").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_PrdOrder").Value = Trim(Mat.Columns.Item("WODoc").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_SalesDoc").Value = Trim(Mat.Columns.Item("SalesDoc").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_SalesLine").Value = Trim(Mat.Columns.Item("SalesLine").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_UItemCode").Value = Trim(Mat.Columns.Item("ItemCode").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_UItemName").Value = Trim(Mat.Columns.Item("ItemName").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_RTCode").Value = Trim(Mat.Columns.Item("RTCode").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_RTCode").Value = Trim(Mat.Columns.Item("RTName").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_OPCode").Value = Trim(Mat.Columns.Item("OPCode").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_OPName").Value = Trim(Mat.Columns.Item("OPName").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.UserFields.Fields.Item("U_SQty").Value = Trim(Mat.Columns.Item("SQty").Cells.Item(i).Specific.string)
                            ' These four fields link each request line back to this document: the
                            ' fixed type "SJ_OUDE", the header DocEntry and DocNum, and the row's
                            ' LineId.
                            oPurRequest.Lines.UserFields.Fields.Item("U_BaseType").Value = "SJ_OUDE"
                            oPurRequest.Lines.UserFields.Fields.Item("U_BaseEntry").Value = orform.Items.Item("DocEntry").Specific.string
                            oPurRequest.Lines.UserFields.Fields.Item("U_BaseNum").Value = orform.Items.Item("DocNum").Specific.string
                            oPurRequest.Lines.UserFields.Fields.Item("U_BaseLine").Value = Trim(Mat.Columns.Item("LineId").Cells.Item(i).Specific.string)
                            oPurRequest.Lines.RequiredDate = CType(orform.Items.Item("DocDueDate").Specific, SAPbouiCOM.EditText).String '交货日期
                            oPurRequest.Lines.VatGroup = "J0" '税组
                            ' The current line is filled first, and Lines.Add then moves to a
                            ' fresh line for the next matrix row.
                            oPurRequest.Lines.Add()

                        Next
                        OPRStr = OPRStr & ")"
                        ' Add returns 0 on success. On any other result, GetLastError supplies the
                        ' message for the status bar and no row is flagged.
                        If oPurRequest.Add() <> 0 Then
                            Dim iErrCode As Integer
                            Dim sError As String = ""
                            SboCompany.GetLastError(iErrCode, sError)
                            SboApplication.SetStatusBarMessage("创建失败!  " & sError, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Else
                            Dim sUpdateSql As String = ""
                            ' GetNewObjectCode returns the key of the request just added, which is
                            ' stored on the lines below.
                            SboCompany.GetNewObjectCode(sPRNo)

                            ' Every line of this document gets U_IsCreate = 'Y' and the new
                            ' request key in U_PRDoc. DocEntry is escaped through SqlStr before it
                            ' goes into the literal.
                            sUpdateSql = " update [@SJ_MMSOUDE1] set u_iscreate = N'Y',U_PRDoc = '" & sPRNo & "' where   docentry = '" & SqlStr(Trim(orform.Items.Item("DocEntry").Specific.string)) & "'  "
                            PublicFun.RecordSet(sUpdateSql, Connection, "")
                            SboApplication.SetStatusBarMessage("添加采购申请单 成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    ElseIf pVal.ItemUID = "1" Then
                        ' Detects duplicate rows and reports both row numbers. Type A keys are
                        ' work orders and type B keys are "receipt*line"; each value is the
                        ' VisOrder of the first row with that key.
                        Dim oHash As New Hashtable

                        DtH = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE")

                        If orform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            ' 接单
                            If pVal.BeforeAction Then
                                ' Cleared at the start of each add attempt, so updates queued by
                                ' an earlier rejected attempt are never run.
                                OnlyStr = ""

                                ' A missing header due date stops the add before any row is
                                ' examined.
                                If Trim(orform.Items.Item("DocDueDate").Specific.String) = "" Then
                                    SboApplication.SetStatusBarMessage("缺少交货日期： 字段 【交货日期】！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                If Trim(DtH.GetValue("U_OutType", 0)) = "A" Then

                                    ' Menu_Del_MatErrRow receives the key column that fits the
                                    ' type: U_SGDoc for A and U_OutReDoc for B.
                                    Call Menu_Del_MatErrRow("Mat", "@SJ_MMSOUDE1", orform, "U_SGDoc", "", "", "")
                                ElseIf Trim(DtH.GetValue("U_OutType", 0)) = "B" Then
                                    Call Menu_Del_MatErrRow("Mat", "@SJ_MMSOUDE1", orform, "U_OutReDoc", "", "", "")
                                End If

                                ' With no visible rows left, the add is vetoed.
                                If Mat.VisualRowCount = 0 Then
                                    SboApplication.SetStatusBarMessage("不允许添加空数据！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    For ss As Integer = 1 To Mat.VisualRowCount
                                        ' Only rows with a work order are checked and queued, for
                                        ' both types. A type B row with an empty SGDoc is skipped
                                        ' even if it names a receipt.
                                        If Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string) <> "" Then
                                            If Trim(DtH.GetValue("U_OutType", 0)) = "A" Then
                                                If Not oHash.ContainsKey(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string)) Then
                                                    oHash.Add(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string), Trim(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string))

                                                    ' Queued, not run, here. It adds this row's quantity
                                                    ' to the work order's U_PurQty, matched by DocEntry.
                                                    ' An empty NOutQty counts as 0.
                                                    OnlyStr = OnlyStr & " UpDate [@SJ_MMSDSPH] SET U_PurQty = ISNULL(U_PurQty,0) + " & If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string)) & " WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string)) & "'"
                                                    ' Compares the work order's remaining quantity,
                                                    ' U_SQty minus U_PurQty read from the database, with
                                                    ' this row's NOutQty. The queued update hasn't run
                                                    ' yet, so 100 - 30 = 70 lets 70 pass and rejects 71.
                                                    ' If no work order is found, there is no check.
                                                    Dim sSQL_Temp As String = "SELECT ISNULL(U_SQty,0)-ISNULL(U_PurQty,0) FROM [@SJ_MMSDSPH] WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string)) & "'"

                                                    Dim arrCurrSGD() As DataRow = Get_DataRow(sSQL_Temp, Connection, "")
                                                    If arrCurrSGD.Length > 0 Then
                                                        If CDbl(arrCurrSGD(0)(0)) < If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string)) Then
                                                            SboApplication.SetStatusBarMessage("行号-【" & Trim(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string) & "】所录入的委外数量超出剩余委外数量【" & CDbl(arrCurrSGD(0)(0)) & "】，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                            BubbleEvent = False
                                                            Exit Sub
                                                        End If
                                                    End If
                                                Else
                                                    SboApplication.SetStatusBarMessage("行号-【" & oHash(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string)) & "】与【" & Trim(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string) & "】所录入的施工单号重复，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                            ElseIf Trim(DtH.GetValue("U_OutType", 0)) = "B" Then
                                                If Not oHash.ContainsKey(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(ss).Specific.string) & "*" & Trim(Mat.Columns.Item("OutReLine").Cells.Item(ss).Specific.string)) Then
                                                    oHash.Add(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(ss).Specific.string) & "*" & Trim(Mat.Columns.Item("OutReLine").Cells.Item(ss).Specific.string), CDbl(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string))
                                                    ' Queues two statements per row. They add NOutQty to
                                                    ' the receipt line's U_NBackQty and to the work
                                                    ' order's U_RepaQty, with an empty NOutQty counting
                                                    ' as 0.
                                                    OnlyStr = OnlyStr & " UpDate [@SJ_MMSOURE1] SET U_NBackQty = ISNULL(U_NBackQty,0) + " & If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string)) & " WHERE  DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(ss).Specific.string)) & "' And LineId = '" & SqlStr(Trim(Mat.Columns.Item("OutReLine").Cells.Item(ss).Specific.string)) & "'  UpDate [@SJ_MMSDSPH] SET U_RepaQty = ISNULL(U_RepaQty,0) + " & If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string)) & " WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string)) & "' "

                                                    ' The remaining returnable amount is U_NInQty minus
                                                    ' U_NBackQty on that receipt line, as the database
                                                    ' holds it before this document.
                                                    Dim sSQL_Temp As String = "SELECT ISNULL(U_NInQty,0)-ISNULL(U_NBackQty,0) FROM [@SJ_MMSOURE1] WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(ss).Specific.string)) & "' AND LineId = '" & SqlStr(Trim(Mat.Columns.Item("OutReLine").Cells.Item(ss).Specific.string)) & "'"
                                                    Dim arrCurrSGD() As DataRow = Get_DataRow(sSQL_Temp, Connection, "")
                                                    If arrCurrSGD.Length > 0 Then
                                                        If CDbl(arrCurrSGD(0)(0)) < If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string)) Then
                                                            SboApplication.SetStatusBarMessage("行号-【" & Trim(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string) & "】的收货单委外数量超出剩余可返工数量【" & CDbl(arrCurrSGD(0)(0)) & "】，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                            BubbleEvent = False
                                                            Exit Sub
                                                        End If
                                                    End If
                                                Else
                                                    SboApplication.SetStatusBarMessage("行号-【" & oHash(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(ss).Specific.string) & "*" & Trim(Mat.Columns.Item("OutReLine").Cells.Item(ss).Specific.string)) & "】与【" & Trim(Mat.Columns.Item("VisOrder").Cells.Item(ss).Specific.string) & "】所录入的收货单行数据重复，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                                ' Only type B rows are checked here. A NOutQty or
                                                ' PriceBefDi that is empty or 0 rejects the add, and
                                                ' type A rows get no such check.
                                                If CDbl(If(Trim(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("NOutQty").Cells.Item(ss).Specific.string))) = 0 OrElse CDbl(If(Trim(Mat.Columns.Item("PriceBefDi").Cells.Item(ss).Specific.string) = "", 0, CDbl(Mat.Columns.Item("PriceBefDi").Cells.Item(ss).Specific.string))) = 0 Then
                                                    SboApplication.SetStatusBarMessage("施工单-【" & Trim(Mat.Columns.Item("SGDoc").Cells.Item(ss).Specific.string) & "】，委外数量和单价不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                            End If
                                        End If

                                    Next
                                End If
                            Else

                            End If
                        ElseIf orform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' 改单							
                            If pVal.BeforeAction Then
                                ' A document can't be changed once added: any save in update mode
                                ' is vetoed.
                                SboApplication.SetStatusBarMessage("当前单据添加后不允许更新！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE

                    If pVal.Before_Action = False Then
                        Mat = orform.Items.Item("Mat").Specific
                        ' When the header due date changes and rows exist, the user chooses
                        ' whether to copy it into every row's DocDueDate. The form is frozen
                        ' during the copy, and answering no leaves the rows unchanged.
                        If pVal.ItemUID = "DocDueDate" And (pVal.ItemChanged = True) Then
                            If Mat.RowCount > 0 Then
                                If Set_MsgBox(SboApplication, SBOLanguage, "是否根据新交货日期更新现有表行，?", "Do you want to update on the new delivery date?", "是", "否", "Yes", "No") Then
                                    orform.Freeze(True)
                                    For i As Integer = 1 To Mat.RowCount
                                        Mat.Columns.Item("DocDueDate").Cells.Item(i).Specific.string = orform.Items.Item("DocDueDate").Specific.string
                                    Next
                                    orform.Freeze(False)
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                        ElseIf pVal.ItemUID = "Mat" Then
                            ' The flush lets DtD see the edited cell, which the Acreage and Weight
                            ' branch reads at index Row - 1, because matrix rows count from 1 and
                            ' records from 0.
                            DtD = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                            Mat.FlushToDataSource()
                            If pVal.ColUID = "PriceBefDi" AndAlso pVal.ItemChanged = True Then
                                ' LineTotal is NOutQty times PriceBefDi, with empty cells counting
                                ' as 0: 70 times 2.5 gives 175. DocTotal is then rebuilt as the
                                ' sum of LineTotal over every visible row.
                                Mat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(IIf(Trim(Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) = "", 0, Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string)) * CDbl(IIf(Trim(Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string) = "", 0, Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)))
                                Dim CLTotal As Double = 0

                                For i As Integer = 1 To Mat.VisualRowCount
                                    CLTotal = CLTotal + CDbl(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next

                                orform.Items.Item("DocTotal").Specific.String = CLTotal
                            ElseIf pVal.ColUID = "NOutQty" AndAlso pVal.ItemChanged = True Then
                                Mat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(IIf(Trim(Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) = "", 0, Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string)) * CDbl(IIf(Trim(Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string) = "", 0, Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string)))
                                Dim CLTotal As Double = 0

                                For i As Integer = 1 To Mat.VisualRowCount
                                    CLTotal = CLTotal + CDbl(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next

                                orform.Items.Item("DocTotal").Specific.String = CLTotal
                            ElseIf (pVal.ColUID = "Acreage" OrElse pVal.ColUID = "Weight") AndAlso pVal.ItemChanged = True Then
                                ' Acreage and Weight edits reprice the row only when it has a
                                ' SetWay; without one the price and totals stay as they were.
                                If Trim(DtD.GetValue("U_SetWay", pVal.Row - 1)) <> "" Then
                                    '功能：更新工序委外价格

                                    Try
                                        orform.Freeze(True)
                                        Dim s_SQL As String = ""
                                        Dim arrDtV() As DataRow
                                        Try

                                            ' SJ_SetOutPrice receives the header card code, the
                                            ' row's item, operation, SetWay and AffiType, and its
                                            ' Acreage, Weight, NOutQty and BaseTime. The second
                                            ' column of its first row becomes the unit price when
                                            ' the first column is non-empty and the price isn't 0;
                                            ' otherwise the price is set to 0.
                                            s_SQL = "EXEC SJ_SetOutPrice '" & SqlStr(Trim(orform.Items.Item("CardCode").Specific.String)) & "','" & SqlStr(Trim(DtD.GetValue("U_ItemCode", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_OPCode", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_SetWay", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_AffiType", pVal.Row - 1))) & "'," & CDbl(DtD.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_BaseTime", pVal.Row - 1)) & ""
                                            arrDtV = Get_DataRow(s_SQL, Connection, "")
                                            If arrDtV.Length > 0 AndAlso Trim(arrDtV(0)(0)) <> "" AndAlso CDbl(arrDtV(0)(1)) <> 0 Then
                                                DtD.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(arrDtV(0)(1)))
                                            Else
                                                DtD.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        ' Reached even when the price query failed, in which case
                                        ' the earlier price stays. The line total and DocTotal are
                                        ' recomputed from the reloaded cells.
                                        Mat.LoadFromDataSource()
                                        Mat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) * CDbl(Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))
                                        Dim CLTotal As Double = 0

                                        For i As Integer = 1 To Mat.VisualRowCount
                                            CLTotal = CLTotal + CDbl(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                        Next

                                        orform.Items.Item("DocTotal").Specific.String = CLTotal
                                    Catch ex As Exception

                                    Finally
                                        orform.Freeze(False)
                                    End Try
                                End If
                            End If
                            ' Runs after any matrix validate, whether or not a branch above
                            ' changed anything.
                            orform.Refresh()
                        Else

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    DtH = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
                    DtD = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")
                    Mat = orform.Items.Item("Mat").Specific

                    ' Changing OutType in add mode enables only the matching picker button and
                    ' empties all lines, so no row of the other type remains. A value other than A
                    ' or B changes nothing.
                    If pVal.ItemUID = "OutType" AndAlso pVal.BeforeAction = False Then
                        If orform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            If Trim(DtH.GetValue("U_OutType", 0)) = "A" Then
                                Try
                                    orform.Freeze(True)
                                    orform.Items.Item("FromOutRe").Enabled = False
                                    orform.Items.Item("FromSGDoc").Enabled = True
                                    DtD.Clear()
                                    Mat.LoadFromDataSource()

                                Catch ex As Exception

                                Finally
                                    orform.Freeze(False)
                                End Try
                            ElseIf Trim(DtH.GetValue("U_OutType", 0)) = "B" Then
                                Try
                                    orform.Freeze(True)
                                    orform.Items.Item("FromSGDoc").Enabled = False
                                    orform.Items.Item("FromOutRe").Enabled = True
                                    DtD.Clear()
                                    Mat.LoadFromDataSource()
                                Catch ex As Exception

                                Finally
                                    orform.Freeze(False)
                                End Try
                            Else
                            End If
                        End If

                    ElseIf pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                        Mat.FlushToDataSource()
                        ' A SetWay change that leaves a non-empty value reprices the row as the
                        ' Acreage and Weight path does. This path has no inner Try, so a failing
                        ' query skips the recalculation entirely.
                        If (pVal.ColUID = "SetWay" AndAlso Trim(DtD.GetValue("U_SetWay", pVal.Row - 1)) <> "") And pVal.ItemChanged = True Then
                            '功能：更新工序委外价格
                            Try
                                orform.Freeze(True)
                                Dim s_SQL As String = ""
                                Dim arrDtV() As DataRow
                                s_SQL = "EXEC SJ_SetOutPrice '" & SqlStr(Trim(orform.Items.Item("CardCode").Specific.String)) & "','" & SqlStr(Trim(DtD.GetValue("U_ItemCode", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_OPCode", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_SetWay", pVal.Row - 1))) & "','" & SqlStr(Trim(DtD.GetValue("U_AffiType", pVal.Row - 1))) & "'," & CDbl(DtD.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(DtD.GetValue("U_BaseTime", pVal.Row - 1)) & ""
                                arrDtV = Get_DataRow(s_SQL, Connection, "")
                                If arrDtV.Length > 0 AndAlso Trim(arrDtV(0)(0)) <> "" AndAlso CDbl(arrDtV(0)(1)) <> 0 Then
                                    DtD.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(arrDtV(0)(1)))
                                Else
                                    DtD.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                End If
                                Mat.LoadFromDataSource()
                                Mat.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(Mat.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) * CDbl(Mat.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))
                                Dim CLTotal As Double = 0

                                For i As Integer = 1 To Mat.VisualRowCount
                                    CLTotal = CLTotal + CDbl(Mat.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next

                                orform.Items.Item("DocTotal").Specific.String = CLTotal
                            Catch ex As Exception

                            Finally
                                orform.Freeze(False)
                            End Try

                        End If

                    Else

                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Mat = orform.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" Then
                        If pVal.ColUID = "SGDoc" And pVal.BeforeAction = False Then
                            ' The work order form is opened by DocEntry, since SGDoc holds the work
                            ' order key shown in the picker.
                            If Mat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Ofm_Call = FormCreate_Mgs(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产施工单.xml"), Mat.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string, FormCount, "", "DocEntry")
                                ' The opened form gets a click on its F1 item before it is shown,
                                ' and so does the operation form below.
                                Ofm_Call.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Ofm_Call.Visible = True
                            End If
                        ElseIf pVal.ColUID = "RTCode" And pVal.BeforeAction = False Then
                            ' The routing master form opens only for a Code that exists in
                            ' @SJ_MMSROUM, and the Code found there is passed to it.
                            sSQL = " select Code from [@SJ_MMSROUM] where Code = '" & SqlStr(Mat.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                Ofm_Call = FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工艺设置.xml"), RecordSet(0)(0), FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                                Ofm_Call.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OPCode" And pVal.BeforeAction = False Then
                            sSQL = " select Code from [@SJ_MMSOPRE] where Code = '" & SqlStr(Mat.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string) & "'"
                            RecordSet = PublicFun.RecordSet(sSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                Ofm_Call = FormCreate_MasterUDO(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工序资源设置.xml"), RecordSet(0)(0), FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                                Ofm_Call.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                Ofm_Call.Visible = True
                            End If
                        Else

                        End If
                    Else

                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    ' After a successful add, run the queued updates and prepare the form for the
                    ' next document. An error here is shown in the status bar.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And orform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Try
                            ' The queued batch runs as one call. It is empty, and nothing runs,
                            ' when no row had a work order.
                            If OnlyStr <> "" Then
                                PublicFun.RecordSet(OnlyStr, Connection, "")
                            End If

                            ' Re-seeds the form for the next document, because the form is still
                            ' in add mode after a successful add.
                            Call Set_FormData(orform) '创建表单和数据
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        End Try
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Closing by any route other than item 2 is vetoed and the user is asked. On
                    ' yes, the form is hidden and item 2 is clicked, and that click's et_CLICK
                    ' stores "2", the value this check lets through.
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            orform.Visible = True
                            If SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消", "") = 1 Then
                                orform.Visible = False
                                orform.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception

                        End Try
                    End If

            End Select
        Catch ex As Exception
            ' The full exception text goes to the status bar; no error from any branch propagates
            ' to the caller.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' An error in the checks before an add stops the add, as a failed check does.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "1" And pVal.BeforeAction = True Then
                BubbleEvent = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the active form. The menus 1282 and 1281 are enabled and disabled in pairs, so after
    ''' either is chosen exactly one of them is off.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim orform As SAPbouiCOM.Form

        orform = SboApplication.Forms.ActiveForm

        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            orform.EnableMenu("1282", True)
            orform.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            orform.EnableMenu("1282", False)
            orform.EnableMenu("1281", True)
            Set_FormData(orform) '创建表单和数据
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            orform.EnableMenu("1282", True)
            orform.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then
            Dim DtD As SAPbouiCOM.DBDataSource
            '删除行
            Try
                Dim Mat As SAPbouiCOM.Matrix = orform.Items.Item("Mat").Specific
                Mat.FlushToDataSource()
                DtD = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")

                Dim iRowsCount = 0
                If DtD.Size > 1 Then
                    ' Remove rows with no work order and no receipt, except the last one. The index advances only
                    ' when a row is kept, because removal shifts the next row into the same
                    ' offset. Kept rows are renumbered 1..n.
                    Do While iRowsCount < DtD.Size
                        ' Rows with work orders A, none, B and none give: A kept as 1, the empty
                        ' row removed, B shifted down and kept as 2, and the last row kept as 3.
                        If (iRowsCount <> DtD.Size - 1) AndAlso Trim(DtD.GetValue("U_SGDoc", iRowsCount)) = "" AndAlso Trim(DtD.GetValue("U_OutReDoc", iRowsCount)) = "" Then
                            DtD.RemoveRecord(iRowsCount)
                        Else
                            DtD.SetValue("VisOrder", iRowsCount, iRowsCount + 1)
                            iRowsCount = iRowsCount + 1
                        End If
                    Loop
                ElseIf DtD.Size = 1 Then
                    ' A single row is always kept and gets VisOrder 1.
                    DtD.SetValue("VisOrder", iRowsCount, iRowsCount + 1)
                End If

                Mat.LoadFromDataSource()
            Catch ex As Exception

            End Try
        ElseIf pVal.MenuUID = "1284" Then
            ' The question is asked whenever this menu event arrives; Menu_Cancel does its work
            ' only in the before pass, and answering no vetoes the menu.
            If Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                Menu_Cancel(pVal, BubbleEvent)
            Else
                BubbleEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the document with direct SQL instead of the standard action. It refuses outside OK
    ''' mode, for status C or Y, and when any line shows a received quantity. Otherwise it reverses
    ''' the quantities the add applied, sets U_Status = 'C' and reloads the document.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim orform As SAPbouiCOM.Form
        Dim DtH, DtD As SAPbouiCOM.DBDataSource
        Dim sSQL As String = ""
        Dim strSQL As String = ""
        Dim arrDtM() As DataRow
        Dim Mat As SAPbouiCOM.Matrix
        Dim blnIsHas As Boolean = False

        orform = SboApplication.Forms.ActiveForm
        DtH = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
        DtD = orform.DataSources.DBDataSources.Item("@SJ_MMSOUDE1")

        Mat = orform.Items.Item("Mat").Specific

        ' Unless the event is inner, the standard cancel is suppressed at once, whatever the
        ' checks below decide.
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If

        If pVal.BeforeAction Then
            If orform.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' Status C rejects a second cancel, and status Y is rejected because a follow-on
            ' document already exists.
            If Trim(DtH.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            Else
                If Trim(DtH.GetValue("U_Status", 0)) = "Y" Then
                    SboApplication.SetStatusBarMessage("当前单据已经生成【采购退货-费用】，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' Sums U_HInQty over all lines in the database; any positive total blocks the
                    ' cancel.
                    sSQL = "SELECT SUM(ISNULL(U_HInQty,0)) FROM [@SJ_MMSOUDE1] WHERE DocEntry = '" & SqlStr(CType(orform.Items.Item("DocEntry").Specific, SAPbouiCOM.EditText).String) & "' "

                    Dim arrDtv() As DataRow = Get_DataRow(sSQL, Connection, "")

                    If arrDtv.Length > 0 Then
                        If CDbl(arrDtv(0)(0)) > 0 Then
                            SboApplication.SetStatusBarMessage("当前单据已经收货，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If

                    ' Mirrors the add: rows are chosen by a non-empty SGDoc, as when they were
                    ' queued, and each row's NOutQty is subtracted where the add added it.
                    For i As Integer = 1 To Mat.VisualRowCount
                        If Trim(Mat.Columns.Item("SGDoc").Cells.Item(i).Specific.string) <> "" Then
                            If Trim(DtH.GetValue("U_OutType", 0)) = "A" Then
                                strSQL = strSQL & " UpDate [@SJ_MMSDSPH] SET U_PurQty = ISNULL(U_PurQty,0) - " & CDbl(Mat.Columns.Item("NOutQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "'"
                            ElseIf Trim(DtH.GetValue("U_OutType", 0)) = "B" Then
                                strSQL = strSQL & " UpDate [@SJ_MMSOURE1] SET U_NBackQty = ISNULL(U_NBackQty,0) - " & CDbl(Mat.Columns.Item("NOutQty").Cells.Item(i).Specific.string) & " WHERE  DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string)) & "' And LineId = '" & SqlStr(Trim(Mat.Columns.Item("OutReLine").Cells.Item(i).Specific.string)) & "'UpDate [@SJ_MMSDSPH] SET U_RepaQty = ISNULL(U_RepaQty,0) - " & CDbl(Mat.Columns.Item("NOutQty").Cells.Item(i).Specific.string) & " WHERE DocEntry = '" & SqlStr(Trim(Mat.Columns.Item("SGDoc").Cells.Item(i).Specific.string)) & "' "
                            End If
                            blnIsHas = True
                        End If
                    Next

                    ' The status update is appended to the reversal batch so both run in one call.
                    ' If the type is neither A nor B, rows set blnIsHas but add no SQL, and
                    ' neither branch cancels anything.
                    If strSQL <> "" Then
                        Try
                            orform.Freeze(True)
                            strSQL = strSQL & " UPDATE [@SJ_MMSOUDE] SET U_Status = 'C' WHERE DocEntry = '" & SqlStr(Trim(CType(orform.Items.Item("DocEntry").Specific, SAPbouiCOM.EditText).String)) & "'"
                            PublicFun.RecordSet(strSQL, Connection, "")

                            ' Find mode clears the fields, so DocNum is saved first, written back,
                            ' and item 1 is clicked to reload the document with its new status.
                            Dim orgDocNum As String = Trim(CType(orform.Items.Item("DocNum").Specific, SAPbouiCOM.EditText).String)
                            orform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                            CType(orform.Items.Item("DocNum").Specific, SAPbouiCOM.EditText).String = orgDocNum
                            orform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                            SboApplication.SetStatusBarMessage("单据已取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        Catch ex As Exception

                        Finally
                            orform.Freeze(False)
                        End Try
                    Else
                        ' A document with no work-order rows is only marked cancelled.
                        If blnIsHas = False Then
                            Try
                                orform.Freeze(True)
                                strSQL = strSQL & " UPDATE [@SJ_MMSOUDE] SET U_Status = 'C' WHERE DocEntry = '" & SqlStr(Trim(CType(orform.Items.Item("DocEntry").Specific, SAPbouiCOM.EditText).String)) & "'"
                                PublicFun.RecordSet(strSQL, Connection, "")

                                Dim orgDocNum As String = Trim(CType(orform.Items.Item("DocNum").Specific, SAPbouiCOM.EditText).String)
                                orform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                CType(orform.Items.Item("DocNum").Specific, SAPbouiCOM.EditText).String = orgDocNum
                                orform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                                SboApplication.SetStatusBarMessage("单据已取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                            Catch ex As Exception

                            Finally
                                orform.Freeze(False)
                            End Try
                        End If
                    End If
                End If
            End If
        Else
        End If
    End Sub

    ''' <summary>
    ''' Opens a new copy of the form from the resource named by docFormXml, in the before pass only.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim dManH As Double
        Dim DuM() As DataRow, dRate As Double
        Dim DtM As DataTable, dataNode As XmlElement, DtlDataNode As XmlElement
        Dim Ofm_Up As SAPbouiCOM.Form
        Dim xeExecSQL3, xeRows3 As XmlElement
        Dim sXMLString As String
        Dim xDocEntry As XmlElement
        Dim arrDt() As DataRow
        Dim xeExecSQL, xeRows As XmlElement
        Dim xDoc As New System.Xml.XmlDocument
        Dim Ofm, orform As SAPbouiCOM.Form
        Dim DtD, DtH As SAPbouiCOM.DBDataSource

        If pVal.BeforeAction = True Then

            Ofm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)

            ' A user for whom Check_IsSuperUser is true, or for whom Get_FormRight returns "F" for
            ' MPS_OUDE, gets a new document from Set_FormData. Any other user gets the form in OK
            ' mode, with SupportedModes set to afm_View plus 4 and no defaults.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("MPS_OUDE", SboApplication.Company.UserName, Connection) = "F" Then
                    Ofm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(Ofm) '创建表单和数据
                Else
                    Ofm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    Ofm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    Ofm.SupportedModes += 4
                End If
            Else
                Call Set_FormData(Ofm) '创建表单和数据
            End If

            ' The form starts on pane 1 and is shown only after the mode and defaults are set.
            Ofm.PaneLevel = 1
            Ofm.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Seeds a new document: it sets the report type, DocUser to sSysUserName, DocDate through
    ''' Set_ItemValue with 0, OutType A and a due date, then puts focus on CardCode.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim DtH As SAPbouiCOM.DBDataSource
        Dim colTime As DateInterval
        Dim iTime As Double
        Dim dtmDocDueDate As Date
        Dim sDoDueDate As String

        oForm.Freeze(True)
        oForm.Items.Item("Mat").Enabled = True
        oForm.ReportType = "A014"

        colTime = DateInterval.Day
        iTime = 1
        dtmDocDueDate = Now()
        ' The due date is the day after today with the time part dropped, written as yyyyMMdd for
        ' the data source. On the last day of a month it gives the first day of the next month.
        dtmDocDueDate = DateAdd(colTime, iTime, dtmDocDueDate.Date)
        sDoDueDate = Trim(dtmDocDueDate.ToString("yyyyMMdd"))

        DtH = oForm.DataSources.DBDataSources.Item("@SJ_MMSOUDE")
        Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL") '申请人

        Set_ItemValue("DocDate", oForm, 0, "WL_XL") '日期 - 过帐日期
        ' OutType is set in the data source, so no combo-select event runs, and the picker buttons
        ' below are set by hand to match type A.
        DtH.SetValue("U_OutType", 0, "A")
        DtH.SetValue("U_DocDueDate", 0, sDoDueDate)

        oForm.Items.Item("CardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oForm.Items.Item("FromOutRe").Enabled = False
        oForm.Items.Item("FromSGDoc").Enabled = True

        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Moves focus to WL_XL before Mat.Enabled is changed, and ignores any error from either step.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)

            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat").Enabled = bBoolean

        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a form from XML under a unique UID and then opens the document sDoc through find mode
    ''' on the sItemUID field.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")
        Dim orform As SAPbouiCOM.Form
        Dim doFormUID As String

        Dim xml As New System.Xml.XmlDocument
        Dim sr As New StreamReader(FileStream)
        Dim sxml As String

        sxml = sr.ReadToEnd
        xml.LoadXml(sxml)

        ' The form UID gets the counter as a suffix and the counter is incremented: UID X with
        ' FormCount 3 becomes "X_3", and the counter becomes 4.
        doFormUID = xml.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xml.SelectSingleNode("Application/forms/action/form/@uid").InnerText = doFormUID
        FormCount = FormCount + 1
        'LoadFromXML使用，必须加，否则创建多个窗体的时候，认为窗体ID是重复的
        SBO_Application.LoadBatchActions(xml.InnerXml)

        orform = SBO_Application.Forms.Item(doFormUID)

        orform.Freeze(True)

        If SBO_Application.Forms.ActiveForm IsNot Nothing AndAlso SBO_Application.Forms.ActiveForm.UniqueID = doFormUID Then

        End If

        ' The key field is enabled only while sDoc is typed in and item 1 is clicked to find the
        ' document, then disabled again.
        orform.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        orform.Items.Item(sItemUID).Enabled = True
        CType(orform.Items.Item(sItemUID).Specific, SAPbouiCOM.EditText).String = sDoc
        orform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        orform.Items.Item(sItemUID).Enabled = False
        orform.Freeze(False)
        orform.Visible = True

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal: ab'c becomes
    ''' ab''c. Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlStr(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return sValue.Replace("'", "''")
    End Function

End Class
End Namespace
