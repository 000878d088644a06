Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Reflection
Imports SAPbobsCOM
Imports PublicClass
Imports SAPbouiCOM

Namespace MMS
Public Class MPS_PRCV
    Inherits BaseForm

    Private sTable As String = "@SJ_MMSPRCV1"
    ''' <summary>
    ''' Name of the source work order column in the detail table, the same column passed literally
    ''' as the key to Menu_Del_MatErrRow.
    ''' </summary>
    Private sCol As String = "U_FrSGDoc"

    ''' <summary>
    ''' Routes item events of this form: link buttons, save checks, approval buttons, child forms,
    ''' the conversion itself, and choose-from-list results for the rows.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Resolved from FormUID once for the whole event. The DataLoad branch later reassigns
        ' oForm to the new selection form, so code after that point in that branch acts on the
        ' child.
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' While a child form opened from this form is registered in Form_ModuleHas, the event is
        ' not passed on to the platform and the child form is brought to the front. This keeps the
        ' selection and time-entry forms acting like modal dialogs.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            ' The stored value is the child form's UniqueID. No Exit Sub follows, so the Select
            ' Case below still runs for this event even though the platform will not act on it.
            GlobalObject.SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        ' The outer Try catches anything not handled inside a branch. Its Catch shows the
        ' exception text and, for a before-action click on item 1, also cancels the save.
        Try
            Dim oMatrix As SAPbouiCOM.Matrix
            ' Each case handles one event type; inside it, the item UID, column UID and
            ' BeforeAction decide whether anything happens.
            Select Case pVal.EventType
                    '----------------点击链接按钮----------------
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

                    ' Runs only after the platform has handled the link press, and only when the
                    ' pressed item is a matrix.
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And Not pVal.BeforeAction Then

                        ' The matrix is taken from the pressed item, so any matrix on the form
                        ' with linked columns is handled here, not only Mat1.
                        oMatrix = oForm.Items.Item(pVal.ItemUID).Specific

                        ' An error while opening the linked form is swallowed by the empty Catch,
                        ' so the user sees no message.
                        Try
                            ' Opens the linked object for the clicked cell, using the column's
                            ' LinkedObjectType and the cell text as the key. FormCount is
                            ' increased so the next form created gets a new number.
                            SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, FormCount, SboApplication, Connection)
                            FormCount = FormCount + 1
                        Catch ex As Exception
                        Finally
                            ' Unfreezes the form whether or not the linked form opened.
                            oForm.Freeze(False)
                        End Try
                    End If
                ' Clicks drive saving, the approval buttons, pane switches, both child forms and
                ' the conversion itself; each branch is picked by ItemUID.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Item 1 is the form's standard Add/Update/OK/Find button. This branch runs on
                    ' every press of it, including the press that ToChange triggers in Find mode
                    ' after a conversion.
                    If pVal.ItemUID = "1" Then

                        ' Header and detail data sources of this form. The conversion later reads
                        ' row values from the detail source by offset.
                        oMatrix = oForm.Items.Item("Mat1").Specific

                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        Dim odbdsDetail As SAPbouiCOM.DBDataSource

                        ' The header data source is read at offset 0 for U_Status, which decides
                        ' below whether rows are checked or the update is refused outright.
                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV")

                        odbdsDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")

                        ' All save checks run before the action, where setting BubbleEvent False
                        ' stops the platform from saving. After the action, this branch does
                        ' nothing.
                        If pVal.BeforeAction = True Then
                            ' Rows are checked before an add, or before an update while the header
                            ' status is not Y. An update on a document with status Y is refused in
                            ' the ElseIf branch below.
                            If (oForm.Mode = BoFormMode.fm_ADD_MODE OrElse (oForm.Mode = BoFormMode.fm_UPDATE_MODE And Trim(odbdsHeader.GetValue("U_Status", 0)) <> "Y")) Then
                                ' Runs before the row count, so the empty check below sees the
                                ' matrix as this call leaves it.
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSPRCV1", oForm, "U_FrSGDoc", "", "", "")

                                ' Exit Sub leaves through the outer Try with BubbleEvent already
                                ' False, so the platform cancels the save.
                                If oMatrix.RowCount = 0 Then
                                    SboApplication.SetStatusBarMessage("转产数据不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If

                                If oMatrix.RowCount > 0 Then
                                    Dim sUpdateSQL As String = ""
                                    Dim sSQL1 As String = ""
                                    Dim Steps As String = ""

                                    ' Checks stop at the first failing row: a status bar message
                                    ' is shown, the save is cancelled and the sub exits. Matrix
                                    ' rows are numbered from 1 to RowCount.
                                    Dim end_max = oMatrix.RowCount
                                    ' end_max is read once before the loop. The checks only read
                                    ' cells and add or remove no rows, so the count matches the
                                    ' rows visited.
                                    For lLoopA = 1 To end_max
                                        ' Trim makes a cell holding only spaces count as empty.
                                        ' Because checking stops at the first failure, only one
                                        ' row is reported per click.
                                        If Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("第 " & CStr(lLoopA) & "行， 对应转出施工单单号缺失请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)

                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' The cell text is compared as a number, so a quantity of
                                        ' 0 is refused here for every conversion type.
                                        If oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String = 0 Then
                                            ' A blank NCVQty cell never reaches this message:
                                            ' comparing empty text with 0 throws a conversion
                                            ' error, and the outer Catch shows it and cancels the
                                            ' save.
                                            SboApplication.SetStatusBarMessage("施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转产数量应大于0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' The quantity to convert may not exceed the quantity
                                        ' still available for conversion in HCVQty. For example,
                                        ' with HCVQty 50, a quantity of 50 passes and 60 is
                                        ' refused.
                                        If CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) - CDbl(oMatrix.Columns.Item("HCVQty").Cells.Item(lLoopA).Specific.String) > 0 Then
                                            ' NCVQty equal to HCVQty passes, because the
                                            ' difference is 0; only a positive difference is
                                            ' refused. Both cells go through CDbl, so a blank
                                            ' HCVQty throws and the outer Catch cancels the save.
                                            SboApplication.SetStatusBarMessage("施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转产数量超出可转量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        ' Type A transfers the quantity into an existing work
                                        ' order, so a quantity and a target work order are both
                                        ' required.
                                        If Trim(oMatrix.Columns.Item("CVType").Cells.Item(lLoopA).Specific.Selected.value) = "A" Then
                                            If CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) = 0 Then
                                                SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' ToSGDoc is normally filled through the
                                            ' choose-from-list handler below, which also copies
                                            ' the target's operation, team, machine group and
                                            ' times into the row.
                                            If Trim(oMatrix.Columns.Item("ToSGDoc").Cells.Item(lLoopA).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入施工单单号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If


                                        ElseIf Trim(oMatrix.Columns.Item("CVType").Cells.Item(lLoopA).Specific.Selected.value) = "B" Then
                                            If Trim(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' ToOPCode becomes U_OPCode of the new work order. It
                                            ' can be filled from the ToOPCode or the ToSGDoc
                                            ' choose-from-list.
                                            If Trim(oMatrix.Columns.Item("ToOPCode").Cells.Item(lLoopA).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' ToShift becomes U_Shift of the new work order, and
                                            ' it also selects whether the machine group rule below
                                            ' applies.
                                            If Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序对应班组！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' A unit standard time of 0 is refused. The text is
                                            ' converted with CDbl before the comparison.
                                            If CDbl(oMatrix.Columns.Item("ToBaseTime").Cells.Item(lLoopA).Specific.String) = 0 Then
                                                SboApplication.SetStatusBarMessage("请设定施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序对应单件标准工时！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                            ' The new operation must be flagged as an inspection
                                            ' operation, or the row is refused.
                                            If oMatrix.Columns.Item("IsCheck").Cells.Item(lLoopA).Specific.Checked <> True Then
                                                SboApplication.SetStatusBarMessage("请设定施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序必须设置为检验工序！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If

                                            ' This condition is true when ToShift is ZL01, ZB01,
                                            ' ZD01 or ZE01. Those are the teams for which
                                            ' SetItemStatus shows the machine group fields McCode
                                            ' and McName, so a machine group is required for them.
                                            ' Keep this list in step with SetItemStatus.
                                            If Not (Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZL01" AndAlso Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZB01" AndAlso Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZD01") OrElse Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) = "ZE01" Then
                                                ' ToWcRes becomes U_WcRes of the new work order when
                                                ' the conversion runs.
                                                If Trim(oMatrix.Columns.Item("ToWcRes").Cells.Item(lLoopA).Specific.String) = "" Then
                                                    SboApplication.SetStatusBarMessage("请选择转出施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转出工序的机群代码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                    BubbleEvent = False
                                                    Exit Sub
                                                End If
                                            End If



                                        Else
                                            ' A conversion type other than A or B stops the save. No
                                            ' selection throws above, and the handler's Catch stops it.
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产类型！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub

                                        End If

                                    Next

                                End If

                            ElseIf oForm.Mode = BoFormMode.fm_UPDATE_MODE And Trim(odbdsHeader.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("单据已经确认，不能执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    ElseIf pVal.ItemUID = "Approve2" Or pVal.ItemUID = "APSend" Or pVal.ItemUID = "REJ" Or (pVal.ItemUID = "Approve" And pVal.BeforeAction = False) Then

                        ' Approve2, APSend and REJ are checked both before and after the click,
                        ' and Approve only after it. Cancelling the event has an effect only in
                        ' the before-action pass.
                        If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                    ElseIf pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then

                        ' Loading source work orders through the selection form is allowed only
                        ' while a new document is being added.
                        If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                            SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            ' The event is already after the action, so nothing is cancelled; the
                            ' sub only stops before the selection form is created.
                            Exit Sub
                        End If

                        Dim oForm1 As SAPbouiCOM.Form
                        ' Opens the selection form from the embedded resource MMS.转产工单_选择.xml. The
                        ' resource name must match the embedded file's manifest name exactly.
                        oForm1 = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.转产工单_选择.xml"), FormCount, sTitleKeyName)
                        ' From here on, oForm points at the selection form, so its UniqueID is the
                        ' one registered below.
                        oForm = oForm1
                        ' The mapping is registered both ways, parent to child and child to
                        ' parent. The check at the top of ItemEvent then keeps sending focus to
                        ' this child until the mapping is removed.
                        Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                        Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                    ElseIf pVal.ItemUID = "F1" And pVal.BeforeAction = False Then
                        ' Set_FormData clicks F1, so a new document always starts on pane 1.
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" And pVal.BeforeAction = False Then
                        ' The approval history is loaded into the grid before pane 2 is shown.
                        PublicClass.PublicFun.App_View(oForm.TypeEx, oForm.Items.Item("DocNum").Specific.string, "Grid", oForm, GlobalObject.Connection)
                        ' App_View runs first, keyed by form type and DocNum, so the grid holds
                        ' the current document's history when pane 2 appears.
                        oForm.PaneLevel = 2
                    ElseIf pVal.ItemUID = "CEntry" And pVal.BeforeAction = False Then

                        ' Standard time entry is allowed only in OK, Add or Update mode.
                        If oForm.Mode <> BoFormMode.fm_OK_MODE AndAlso oForm.Mode <> BoFormMode.fm_ADD_MODE AndAlso oForm.Mode <> BoFormMode.fm_UPDATE_MODE Then
                            BubbleEvent = False
                            Exit Sub
                        End If

                        oMatrix = oForm.Items.Item("Mat1").Specific
                        Dim odbdsDetail1 As SAPbouiCOM.DBDataSource
                        ' The time-entry form is seeded from this data source at offset 0, the
                        ' first detail row, and not from the selected matrix row.
                        odbdsDetail1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")
                        ' Nothing is opened when the matrix has no visible rows.
                        If oMatrix.VisualRowCount > 0 Then
                            ' Flushes what was typed in the matrix into the data source, because
                            ' the values below are read from the data source and not from the
                            ' matrix cells.
                            oMatrix.FlushToDataSource()
                            Dim oForm2 As SAPbouiCOM.Form
                            ' The time-entry form is also built from an embedded resource, and its
                            ' manifest name must match exactly.
                            oForm2 = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream("MMS.工序转产标准工时录入.xml"), FormCount, sTitleKeyName)
                            ' Registers the time-entry form as this form's child, so clicks on
                            ' this form bring the time-entry form forward instead (see the check
                            ' at the top of ItemEvent).
                            Form_ModuleHas.Add(pVal.FormUID, oForm2.UniqueID)
                            Module_FormModuleHas.Add(oForm2.UniqueID, pVal.FormUID)

                            Dim RecordSet As DataRow()
                            Dim sSQL As String
                            Dim sMsg As String = ""
                            ' Everything that fills the child form runs inside this Try. Its empty
                            ' Catch means a failure leaves the child partly filled, yet still open
                            ' and registered.
                            Try
                                ' Freezing keeps the child form from redrawing for each of the
                                ' many value and visibility changes below.
                                oForm2.Freeze(True)

                                ' The child form is seeded from the first detail row (offset 0):
                                ' team, operation, standard time, planned time and machine group.
                                ' Assist time starts at 0, row number at 1 and IsFocus at N.
                                oForm2.DataSources.UserDataSources.Item("TeamCode").Value = odbdsDetail1.GetValue("U_ToShift", 0)
                                ' ProCode is the key for the operation master lookup below.
                                oForm2.DataSources.UserDataSources.Item("ProCode").Value = odbdsDetail1.GetValue("U_ToOPCode", 0)
                                oForm2.DataSources.UserDataSources.Item("NormTime").Value = odbdsDetail1.GetValue("U_ToBaseTime", 0)
                                oForm2.DataSources.UserDataSources.Item("PlanTime").Value = odbdsDetail1.GetValue("U_ToPTime", 0)
                                oForm2.DataSources.UserDataSources.Item("AssTime").Value = "0"
                                oForm2.DataSources.UserDataSources.Item("RowNum").Value = "1"
                                ' McCode on the child starts from the row's machine group. It is
                                ' one of the fields that SetItemStatus shows for ZL01, ZB01, ZD01
                                ' and ZE01.
                                oForm2.DataSources.UserDataSources.Item("McCode").Value = odbdsDetail1.GetValue("U_ToWCRes", 0)
                                oForm2.DataSources.UserDataSources.Item("IsFocus").Value = "N"
                                ' Errors in the lookup are swallowed, so the visibility decision
                                ' below still runs with whatever values the child already holds.
                                Try
                                    ' When the team code or process parameter is still empty, team
                                    ' code, team name and process parameter are filled from the
                                    ' operation master [@SJ_MMSOPRE], keyed on the operation code.
                                    If Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value) = "" OrElse Trim(oForm2.DataSources.UserDataSources.Item("OPTeam").Value) = "" Then
                                        '生产行数据
                                        sSQL = " SELECT  isnull(T0.U_Shift,'') 班组代码,isnull(T0.U_TeamName,'') 班组名称,isnull(T0.U_OPTeam,'') 工艺参数   " & vbLf _
                                          & " From [@SJ_MMSOPRE] T0  " & vbLf _
                                         & " WHERE Code = '" & SqlValue(Trim(oForm2.DataSources.UserDataSources.Item("ProCode").Value)) & "' "

                                        ' ISNULL in the query turns missing team values into empty
                                        ' text, so the assignments below receive strings rather
                                        ' than DBNull, and the emptiness test later treats those
                                        ' values as missing.
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL, Connection, "")
                                        ' When no operation matches, TeamCode, TeamName and OPTeam
                                        ' keep the values they already had.
                                        If RecordSet.Length > 0 Then
                                            oForm2.DataSources.UserDataSources.Item("TeamCode").Value = RecordSet(0).Item("班组代码")
                                            oForm2.DataSources.UserDataSources.Item("TeamName").Value = RecordSet(0).Item("班组名称")
                                            oForm2.DataSources.UserDataSources.Item("OPTeam").Value = RecordSet(0).Item("工艺参数")

                                            ' The team code found in the operation master is also
                                            ' written back into the detail data source, at the
                                            ' first row (offset 0) that seeded the child form.
                                            odbdsDetail1.SetValue("U_ToShift", 0, RecordSet(0).Item("班组代码"))

                                        End If

                                    End If

                                Catch ex As Exception

                                End Try
                                ' The team-specific fields are shown, and IsOpen is set to Y, only
                                ' when team code, operation code and process parameter are all
                                ' filled. Otherwise every parameter field is hidden, IsOpen is set
                                ' to N and the user is told which values to check.
                                If Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value) <> "" And Trim(oForm2.DataSources.UserDataSources.Item("ProCode").Value) <> "" And Trim(oForm2.DataSources.UserDataSources.Item("OPTeam").Value) <> "" Then
                                    ' Clicks WL_XL on the conversion form, not on the child, which
                                    ' moves focus on the conversion form to that item.
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ' Calls the three-argument SetItemStatus, which sets field
                                    ' visibility on the child form for this team. It does not call
                                    ' the two-argument overload that decides editing rights.
                                    SetItemStatus(oForm2, Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value), True)
                                    ' IsOpen records on the child whether its parameter fields
                                    ' were opened for a known team.
                                    oForm2.DataSources.UserDataSources.Item("IsOpen").Value = "Y"
                                Else
                                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ' With ISOpen False, every parameter field is hidden whatever
                                    ' the team code is.
                                    SetItemStatus(oForm2, Trim(oForm2.DataSources.UserDataSources.Item("TeamCode").Value), False)
                                    oForm2.DataSources.UserDataSources.Item("IsOpen").Value = "N"
                                    SboApplication.SetStatusBarMessage("当前工序行，缺少必要信息! -请检查班组代码、工序代码、工艺参数是否为空。", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    ' The time-entry form stays open and registered as this form's
                                    ' child.
                                    Exit Sub
                                End If
                            Catch ex As Exception
                            Finally
                                ' Finally also runs on the Exit Sub inside the Try above, so the
                                ' child form is always unfrozen.
                                oForm2.Freeze(False)
                            End Try
                        End If
                    ElseIf pVal.ItemUID = "ToChange" Then
                        oMatrix = oForm.Items.Item("Mat1").Specific

                        Dim odbdsHeader As SAPbouiCOM.DBDataSource
                        Dim odbdsDetail As SAPbouiCOM.DBDataSource

                        odbdsHeader = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV")

                        odbdsDetail = oForm.DataSources.DBDataSources.Item("@SJ_MMSPRCV1")

                        ' A conversion can run only on a saved document, in OK mode, whose status
                        ' is not yet Y. Because the batch sets status Y, each document can be
                        ' converted once.
                        If pVal.BeforeAction = True Then
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确认状态下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            If Trim(odbdsHeader.GetValue("U_Status", 0)) = "Y" Then
                                SboApplication.SetStatusBarMessage("单据已经确认，不能执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' Runs here as well before the row count, so any rows it removes are
                            ' neither checked nor turned into SQL.
                            PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSPRCV1", oForm, "U_FrSGDoc", "", "", "")

                            If oMatrix.RowCount = 0 Then
                                SboApplication.SetStatusBarMessage("转产数据不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If

                            ' The loop below both validates rows and builds SQL, and nothing is
                            ' sent to the database until the loop has passed every row.
                            If oMatrix.RowCount > 0 Then
                                ' sUpdateSQL collects quantity updates and status changes, Steps
                                ' collects the insert blocks for type B rows, and sSQL1 holds the
                                ' source query for the current row.
                                Dim sUpdateSQL As String = ""
                                Dim sSQL1 As String = ""
                                Dim Steps As String = ""

                                Dim end_max = oMatrix.RowCount

                                ' These are the same row checks as in the Add/Update path above;
                                ' keep the two in step. This path also builds the SQL for each row
                                ' that passes.
                                For lLoopA = 1 To end_max
                                    ' Any failing row ends the sub before the batch is sent, so a
                                    ' run sends SQL for all rows or for none. Rows are handled in
                                    ' matrix order, so type B rows receive increasing work order
                                    ' keys.
                                    If Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) = "" Then
                                        SboApplication.SetStatusBarMessage("第 " & CStr(lLoopA) & "行， 对应转出施工单单号缺失请检查！", SAPbouiCOM.BoMessageTime.bmt_Short, True)

                                        BubbleEvent = False
                                        Exit Sub
                                    End If

                                    ' As in the save path, a blank quantity makes this comparison
                                    ' throw. The outer Catch shows the error, and because the
                                    ' batch has not been sent yet, nothing is written.
                                    If oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String = 0 Then
                                        SboApplication.SetStatusBarMessage("施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转产数量应大于0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    If CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) - CDbl(oMatrix.Columns.Item("HCVQty").Cells.Item(lLoopA).Specific.String) > 0 Then
                                        SboApplication.SetStatusBarMessage("施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转产数量超出可转量!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Type A: checks quantity and target work order, then queues
                                    ' the quantity move between the two work orders.
                                    If Trim(oMatrix.Columns.Item("CVType").Cells.Item(lLoopA).Specific.Selected.value) = "A" Then
                                        If CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) = 0 Then
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If Trim(oMatrix.Columns.Item("ToSGDoc").Cells.Item(lLoopA).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入施工单单号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' Type A moves the quantity between two existing work
                                        ' orders. The entered quantity is subtracted from U_SQty
                                        ' of the source FrSGDoc and added to U_SQty of the target
                                        ' ToSGDoc. The statements pile up in sUpdateSQL and run
                                        ' only after every row has passed its checks.
                                        sUpdateSQL &= "UpDate [@SJ_MMSDSPH] set U_SQty = ISNULL(U_SQty,0) - " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & ",U_WIPQty = ISNULL(U_SQty,0) - " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & " -  isnull(U_FeeQty,0) WHERE DocEntry = '" & SqlValue(Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String)) & "' "
                                        ' In both statements, U_WIPQty is computed from U_SQty as
                                        ' it was before this UPDATE, because SQL Server evaluates
                                        ' every SET expression against the old row. For example, a
                                        ' source with SQty 100 and FeeQty 5 and a quantity of 30
                                        ' ends with SQty 70 and WIPQty 65; a target with SQty 40
                                        ' and FeeQty 0 ends with SQty 70 and WIPQty 70.
                                        sUpdateSQL &= "UpDate [@SJ_MMSDSPH] set U_SQty = ISNULL(U_SQty,0) + " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & ",U_WIPQty = ISNULL(U_SQty,0) + " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & " -  isnull(U_FeeQty,0) WHERE DocEntry = '" & SqlValue(Trim(oMatrix.Columns.Item("ToSGDoc").Cells.Item(lLoopA).Specific.String)) & "'"
                                        ' Appended once for each type A row, and running it more
                                        ' than once writes the same Y. When every row is type A,
                                        ' this statement alone marks the document converted.
                                        sUpdateSQL &= " update [@SJ_MMSPRCV] set u_status = 'Y' where DocEntry = '" & SqlValue(Trim(odbdsHeader.GetValue("DocEntry", 0))) & "' "
                                    ElseIf Trim(oMatrix.Columns.Item("CVType").Cells.Item(lLoopA).Specific.Selected.value) = "B" Then
                                        If Trim(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产数量！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If Trim(oMatrix.Columns.Item("ToOPCode").Cells.Item(lLoopA).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) = "" Then
                                            SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序对应班组！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If CDbl(oMatrix.Columns.Item("ToBaseTime").Cells.Item(lLoopA).Specific.String) = 0 Then
                                            SboApplication.SetStatusBarMessage("请设定施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序对应单件标准工时！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If
                                        If oMatrix.Columns.Item("IsCheck").Cells.Item(lLoopA).Specific.Checked <> True Then
                                            SboApplication.SetStatusBarMessage("请设定施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转入工序必须设置为检验工序！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' Same team list as the Add/Update check. ZL01, ZB01, ZD01
                                        ' or ZE01 require a machine group in ToWcRes before the
                                        ' conversion can run.
                                        If Not (Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZL01" AndAlso Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZB01" AndAlso Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) <> "ZD01") OrElse Trim(oMatrix.Columns.Item("ToShift").Cells.Item(lLoopA).Specific.String) = "ZE01" Then
                                            If Trim(oMatrix.Columns.Item("ToWcRes").Cells.Item(lLoopA).Specific.String) = "" Then
                                                SboApplication.SetStatusBarMessage("请选择转出施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 对应转出工序的机群代码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                                BubbleEvent = False
                                                Exit Sub
                                            End If
                                        End If

                                        ' Type B only takes the quantity off the source work order
                                        ' here. The new inspection work order inserted below
                                        ' receives the same quantity as its U_SQty.
                                        sUpdateSQL &= "UpDate [@SJ_MMSDSPH] set U_SQty = ISNULL(U_SQty,0) - " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & ",U_WIPQty = ISNULL(U_SQty,0) - " & CDbl(oMatrix.Columns.Item("NCVQty").Cells.Item(lLoopA).Specific.String) & " -  isnull(U_FeeQty,0) WHERE DocEntry = '" & SqlValue(Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String)) & "'"

                                        ' Reads the source work order. Its order, route, BOM
                                        ' version, defect handling and sales references are copied
                                        ' into the new work order. The U_ORNO column is aliased as
                                        ' sTitleKeyName and read back below under that same key,
                                        ' so the alias and the lookup must keep using the same
                                        ' name.
                                        sSQL1 = " select T0.DocEntry 施工单号, " & vbLf _
                                             & "       ISNULL(T0.U_WODoc,'') 生产订单, " & vbLf _
                                             & "       ISNULL(T0.U_ORNO,'') " & sTitleKeyName & ", " & vbLf _
                                             & "       ISNULL(T0.U_DocType,'') 单据类型, " & vbLf _
                                             & "       ISNULL(T0.U_RTCode,'') 工艺代码, " & vbLf _
                                             & "       ISNULL(T0.U_ItemCode,'') 物料代码, " & vbLf _
                                             & "       ISNULL(T0.U_CardCode,'') 委外加工商代码, " & vbLf _
                                             & "       ISNULL(U_CardName,'') 委外加工商名称, " & vbLf _
                                             & "       ISNULL(U_ItemName,'') 物料描述, " & vbLf _
                                             & "       ISNULL(U_RTName,'') 工艺名称, " & vbLf _
                                             & "        ISNULL(U_BaseTime,0) 单件标准工时, " & vbLf _
                                             & "        ISNULL(U_CheckDoc,'') 检验模版单, " & vbLf _
                                             & "        ISNULL(U_Remark,'') 备注, " & vbLf _
                                             & "        ISNULL(U_RepaDoc,'') 返修施工单号, " & vbLf _
                                             & "        ISNULL(U_BOMCode,'V1') 版本, " & vbLf _
                                             & "        ISNULL(U_FAIHDoc,'') 不良品处理单号, " & vbLf _
                                             & "        ISNULL(U_FAIHLine,'')  不良品处理行号, " & vbLf _
                                             & "        ISNULL(U_SalesDoc,'') 销售订单号, " & vbLf _
                                             & "        ISNULL(U_SalesLine,'') 销售行号, " & vbLf _
                                             & "        ISNULL(U_DTL010,'') 关键字明细, " & vbLf _
                                              & "         ISNULL(U_CheckName,'') 模版名称 " & vbLf _
                                            & " FROM  [@SJ_MMSDSPH] T0 " & vbLf _
                                             & " WHERE DocEntry = '" & SqlValue(Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String)) & "'"

                                        ' The header fields of the new work order are taken from
                                        ' the first row of this result.
                                        Dim RecordSet As DataRow()
                                        ' Only the first returned row is read. If FrSGDoc matches
                                        ' no work order, RecordSet(0) throws while the insert is
                                        ' being built, the outer Catch shows the error, and none
                                        ' of the collected SQL is sent. The source row supplies
                                        ' the order, sTitleKeyName value, keyword detail, route
                                        ' code and name, BOM version, and the repair,
                                        ' defect-handling and sales references. Item, supplier,
                                        ' remark, check template, operation, team, machine group,
                                        ' dates and times come from detail offset lLoopA - 1, and
                                        ' U_SQty and U_WIPQty both equal the entered quantity.
                                        RecordSet = PublicClass.PublicFun.Get_DataRow(sSQL1, Connection, "")

                                        ' The new work order key is taken as the largest existing
                                        ' DocEntry plus one, or 2 when the table is empty
                                        ' (ISNULL(MAX, 1) + 1). For example, a largest DocEntry of
                                        ' 57 gives 58. DocNum is set to the same value.
                                        Steps &= IIf(Steps = "", "declare @DocEntry as int  ", "") & vbLf _
                                              & "select @DocEntry = isnull(max(DocEntry),1) + 1 from  [@SJ_MMSDSPH] " & vbLf _
                                              & "INSERT INTO [@SJ_MMSDSPH] " & vbLf _
                                              & "           ([DocEntry],[DocNum],[Period],[Instance],[Series],[Handwrtten] " & vbLf _
                                              & "           ,[Canceled],[Object],[LogInst],[UserSign],[Transfered],[Status] " & vbLf _
                                              & "           ,[CreateDate],[CreateTime],[UpdateDate],[UpdateTime],[DataSource] " & vbLf _
                                              & "           ,[U_WODoc],[U_ORNO],[U_DTL010],[U_SQty],[U_WIPQty],[U_RTCode],[U_OPCode] " & vbLf _
                                              & "           ,[U_DeptCode],[U_Shift],[U_TeamName],[U_WCenter],[U_DocType],[U_CardCode],[U_CardName] " & vbLf _
                                              & "           ,[U_User],[U_Date],[U_OPType],[U_OPType2],[U_ItemCode],[U_NOPCode] " & vbLf _
                                              & "           ,[U_OPOrder],[U_CheckDoc],[U_OPName],[U_RTName],[U_ItemName],[U_Remark],[U_WcRes]" & vbLf _
                                              & "           ,[U_FrDate],[U_FrTime],[U_ToDate],[U_ToTime],[U_BOMCode],[U_RepaDoc],[U_FAIHDoc]" & vbLf _
                                              & "           ,[U_FAIHLine],[U_DocStatus],[U_SalesDoc],[U_SalesLine]" & vbLf _
                                              & "           ,[U_PTime],[U_BaseQty],[U_AccMode],[U_AccRate],[U_BaseTime],[U_TType],[U_HowMany],[U_Subcont],[U_IsCheck])" & vbLf _
                                 & " values(@DocEntry,@DocEntry,MONTH(GETDATE()),0,0,'N','N','SJ_MMSDSPH',NULL,'1', 'N','O',convert(nvarchar(10),getdate() ,112),    " & vbLf _
                                 & " replace(convert(varchar(5),getdate() ,108),':','' ),                                                                          " & vbLf _
                                 & " convert(nvarchar(10),getdate() ,112),replace(convert(varchar(5),getdate() ,108),':','' ),'I'," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("生产订单"))) & "','" & SqlValue(Trim(RecordSet(0).Item(sTitleKeyName))) & "','" & SqlValue(Trim(RecordSet(0).Item("关键字明细"))) & "'," & vbLf _
                                 & " " & CDbl(odbdsDetail.GetValue("U_NCVQty", lLoopA - 1)) & ",'" & SqlValue(Trim(odbdsDetail.GetValue("U_NCVQty", lLoopA - 1))) & "'," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("工艺代码"))) & "','" & SqlValue(Trim(odbdsDetail.GetValue("U_ToOPCode", lLoopA - 1))) & "'," & vbLf _
                                 & " '','" & SqlValue(Trim(odbdsDetail.GetValue("U_ToShift", lLoopA - 1))) & "','',''," & vbLf _
                                 & " " & IIf(Trim(odbdsDetail.GetValue("U_DocType", 0)) = "", "'A'", "'" & SqlValue(Trim(odbdsDetail.GetValue("U_DocType", 0))) & "'") & ", '" & SqlValue(Trim(odbdsDetail.GetValue("U_CardCode", lLoopA - 1))) & "','" & SqlValue(Trim(odbdsDetail.GetValue("U_CardName", lLoopA - 1))) & "'," & vbLf _
                                 & "  '" & SqlValue(GlobalObject.sSysUserName) & "',convert(nvarchar(10),getdate() ,112)," & vbLf _
                                 & " 'E','M'," & vbLf _
                                 & " '" & SqlValue(Trim(odbdsDetail.GetValue("U_ItemCode", lLoopA - 1))) & "',''," & vbLf _
                                 & " ''," & vbLf _
                                 & " '" & SqlValue(Trim(odbdsDetail.GetValue("U_ToCheckDoc", lLoopA - 1))) & "',''," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("工艺名称"))) & "'," & vbLf _
                                 & " '" & SqlValue(Trim(odbdsDetail.GetValue("U_ItemName", lLoopA - 1))) & "','" & SqlValue(Trim(odbdsDetail.GetValue("U_Remark", lLoopA - 1))) & "','" & SqlValue(Trim(odbdsDetail.GetValue("U_ToWcRes", lLoopA - 1))) & "'," & vbLf _
                                 & " " & IIf(Trim(odbdsDetail.GetValue("U_ToFDate", lLoopA - 1)) = "", "NULL", "'" & SqlValue(Trim(odbdsDetail.GetValue("U_ToFDate", lLoopA - 1))) & "'") & "," & vbLf _
                                 & " NULL," & vbLf _
                                 & " " & IIf(Trim(odbdsDetail.GetValue("U_ToTDate", lLoopA - 1)) = "", "NULL", "'" & SqlValue(Trim(odbdsDetail.GetValue("U_ToTDate", lLoopA - 1))) & "'") & "," & vbLf _
                                 & " NULL," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("版本"))) & "','" & SqlValue(Trim(RecordSet(0).Item("返修施工单号"))) & "'," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("不良品处理单号"))) & "','" & SqlValue(Trim(RecordSet(0).Item("不良品处理行号"))) & "','A'," & vbLf _
                                 & " '" & SqlValue(Trim(RecordSet(0).Item("销售订单号"))) & "','" & SqlValue(Trim(RecordSet(0).Item("销售行号"))) & "'," & vbLf _
                                 & " " & CDbl(odbdsDetail.GetValue("U_ToPTime", lLoopA - 1)) & ",1," & vbLf _
                                 & " 'B',0," & vbLf _
                                 & " " & CDbl(odbdsDetail.GetValue("U_ToBaseTime", lLoopA - 1)) & ",'D'," & vbLf _
                                 & " 0,'" & SqlValue(Trim(odbdsDetail.GetValue("U_ToSubcont", lLoopA - 1))) & "','" & SqlValue(Trim(odbdsDetail.GetValue("U_ToIsCheck", lLoopA - 1))) & "')"

                                        ' After the direct insert, NNM1.NextNumber and
                                        ' ONNM.AutoKey for object SJ_DSPH are moved to @DocEntry +
                                        ' 1. For example, a new key of 58 sets both to 59, so the
                                        ' next work order added through the UI does not reuse the
                                        ' key just written.
                                        Steps &= " update nnm1 set nextnumber =  @DocEntry + 1 where objectcode = 'SJ_DSPH' " _
                                            & " update onnm set autokey = @DocEntry + 1 where objectcode = 'SJ_DSPH'  " _
                                            & " update [@SJ_MMSPRCV] set u_status = 'Y' " _
                                            & " where DocEntry = '" & SqlValue(Trim(odbdsHeader.GetValue("DocEntry", 0))) & "' " _
                                            & "  update [@SJ_MMSPRCV1] set U_ToSGDoc = @DocEntry " _
                                            & " where DocEntry = '" & SqlValue(Trim(odbdsHeader.GetValue("DocEntry", 0))) & "' and LineId = '" & SqlValue(Trim(odbdsDetail.GetValue("LineId", lLoopA - 1))) & "' "

                                    Else

                                        ' A row whose type is neither A nor B stops the run before
                                        ' any SQL is sent. Here the message is shown with the
                                        ' error flag False.
                                        SboApplication.SetStatusBarMessage("请选择施工单 " & Trim(oMatrix.Columns.Item("FrSGDoc").Cells.Item(lLoopA).Specific.String) & " 转产类型！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next

                                ' The form is frozen only for the execution and the reload, and
                                ' the Finally below releases it on both success and failure.
                                Try
                                    oForm.Freeze(True)

                                    ' DocNum is read before the mode change, because switching to
                                    ' Find mode clears the header fields.
                                    Dim sDocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)

                                    ' The quantity updates are sent first and the insert steps
                                    ' after them, in a single call. When the call throws, the
                                    ' catch below only shows a failure message and the form stays
                                    ' where it was.
                                    RecordSet = PublicClass.PublicFun.RecordSet(sUpdateSQL & Steps, Connection, "")
                                    ' To reload the record, the form goes to Find mode, the saved
                                    ' DocNum is put back, and button 1 is clicked. This click
                                    ' raises et_CLICK for item 1 again, but in Find mode the row
                                    ' checks above are skipped because they run only in Add or
                                    ' Update mode. The reload shows status Y and the new U_ToSGDoc
                                    ' values.
                                    oForm.Mode = BoFormMode.fm_FIND_MODE
                                    ' Puts the saved DocNum into the Find field, so the click
                                    ' below searches for this same document.
                                    oForm.Items.Item("DocNum").Specific.String = sDocNum
                                    oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                                    ' Shown after the reload, so the message appears with the
                                    ' refreshed form.
                                    SboApplication.SetStatusBarMessage("转产成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                Catch ex As Exception
                                    ' Any exception in this Try, whether from the batch or from
                                    ' the reload after it, shows this message instead of the
                                    ' exception text.
                                    SboApplication.SetStatusBarMessage("转产失败！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        End If
                    End If

                ' Lost focus is handled only after the platform has processed it.
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "FPO" Then
                                ' Leaving an FPO cell passes the detail table sTable and the
                                ' matrix to Menu_Add_MatrixRow.
                                PublicClass.PublicFun.Menu_Add_MatrixRow(sTable, "Mat1", oForm, "FPO", "")

                            ElseIf pVal.ColUID = "TOWOR" Then
                                ' TOWOR holds a production order key, which is matched against
                                ' OWOR.DocEntry.
                                oMatrix = oForm.Items.Item("Mat1").Specific

                                Dim sSql As String
                                ' Leaving a TOWOR cell looks up the production order in OWOR and
                                ' copies its U_NumAtCard into TPO. When no order matches, TPO
                                ' keeps its value.
                                sSql = " select U_NumAtCard from owor where docentry = '" & SqlValue(oMatrix.Columns.Item("TOWOR").Cells.Item(pVal.Row).Specific.string) & "'  "

                                Dim RecordSet As DataRow()
                                ' RecordSet returns rows here as well; RecordSet(0)(0) below is
                                ' the single selected column, U_NumAtCard.
                                RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                                If RecordSet.Length > 0 Then
                                    ' Only the row that lost focus is updated.
                                    oMatrix.Columns.Item("TPO").Cells.Item(pVal.Row).Specific.string = RecordSet(0)(0)
                                End If
                            End If

                        End If

                    End If
                ' Choose-from-list results are applied only after the selection and only for Mat1.
                ' The column the list was opened from decides which fields are copied.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

                    If pVal.ItemUID = "Mat1" AndAlso Not pVal.BeforeAction Then
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' Choosing a target work order copies its key, operation, team, machine
                        ' group, unit standard time and planned time into the row. Values come
                        ' from the first selected record only.
                        If pVal.ColUID = "ToSGDoc" Then
                            ' Each value is set in its own Try, so a field missing from the chosen
                            ' record does not stop the others. SetCellWithoutValidation writes the
                            ' cell without raising the column's validate event.
                            Try
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToSGDoc", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0))

                            Catch ex As Exception

                            End Try
                            Try
                                ' U_OPCode of the chosen work order becomes the row's target
                                ' operation.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToOPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPCode", 0))

                            Catch ex As Exception

                            End Try

                            Try
                                ' U_Shift fills ToShift, which decides whether the save checks
                                ' require a machine group.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToShift", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Shift", 0))

                            Catch ex As Exception

                            End Try

                            Try
                                ' U_WcRes fills ToWcRes, which type B rows need for teams ZL01,
                                ' ZB01, ZD01 and ZE01.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToWcRes", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WcRes", 0))

                            Catch ex As Exception

                            End Try

                            Try
                                ' U_BaseTime fills ToBaseTime, which type B rows must hold as a
                                ' non-zero number.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToBaseTime", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_BaseTime", 0))

                            Catch ex As Exception

                            End Try
                            Try
                                ' ToPTime later becomes U_PTime of a new work order and, for the
                                ' first row, PlanTime on the time-entry form.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToPTime", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PTime", 0))

                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ColUID = "ToOPCode" Then

                            Try
                                ' Choosing an operation also copies its process parameter into
                                ' ToOPTeam.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToOPCode", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))

                            Catch ex As Exception

                            End Try
                            Try
                                ' U_OPTeam of the chosen operation goes to ToOPTeam.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToOPTeam", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPTeam", 0))

                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ColUID = "ToShift" Then
                            Try
                                ' Choosing a team directly stores only its Code; no team name is
                                ' copied into the row.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToShift", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))

                            Catch ex As Exception

                            End Try

                        ElseIf pVal.ColUID = "ToWcRes" Then
                            Try
                                ' Choosing a machine group directly stores only its Code in
                                ' ToWcRes.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "ToWcRes", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))

                            Catch ex As Exception

                            End Try

                        End If


                    End If
                ' Combo selections and double clicks are matched but do nothing.
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

            End Select
        Catch ex As Exception
            ' Any error not caught above is shown in the status bar with the full exception text.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' An error in the row checks before a save also stops the save, as a failed check does.
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "1" And pVal.BeforeAction = True Then
                BubbleEvent = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the Add (1282) and Find (1281) menus consistent with what the form is doing. While one
    ''' of them is active it is disabled and the other is enabled.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' The form is taken from ActiveForm rather than from an event UID, so the menu changes
        ' apply to whichever form is active when the menu fires.
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        ' After moving to another record (Next 1288, Previous 1289, First 1290, Last 1291), both
        ' Add and Find are enabled again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            ' After navigation the form shows an existing record, so both Add and Find are offered
            ' again.
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            ' Choosing Add disables Add itself, while Find stays available.
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            ' A new document starts with an empty matrix, the current user and the default date,
            ' on pane 1.
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        End If

    End Sub


    ''' <summary>
    ''' Add Row (1292) and Delete Row (1293) are enabled only while the document status is N. Each
    ''' menu is touched only when its state needs to change.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(eventInfo.FormUID)

        ' Status is a combo item read through its selected value. Only N enables the row menus;
        ' any other status, R included, disables both.
        If oForm.Items.Item("Status").Specific.selected.value = "N" Then
            ' Menus 1292 and 1293 are application-wide menu objects, not items of this form.
            If Not GlobalObject.SboApplication.Menus.Item("1292").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1292").Enabled = True

            End If
            If Not GlobalObject.SboApplication.Menus.Item("1293").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1293").Enabled = True

            End If
        Else
            If GlobalObject.SboApplication.Menus.Item("1292").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1292").Enabled = False

            End If
            If GlobalObject.SboApplication.Menus.Item("1293").Enabled Then
                GlobalObject.SboApplication.Menus.Item("1293").Enabled = False

            End If
        End If

    End Sub

    ''' <summary>
    ''' Resets the form for a new document. The matrix is cleared, DocUser is set to the logged-in
    ''' company user, DocDate is set through Set_ItemValue with 0, and F1 is clicked to show the
    ''' first pane.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' Freezing hides the intermediate states while the matrix is cleared and the header values
        ' are set.
        oForm.Freeze(True)

        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat1").Specific
        oMatrix.Clear()

        ' WL_XL is passed as the last argument. It is the same item the form clicks elsewhere
        ' before enabling or disabling fields.
        PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.SboApplication.Company.UserName, "WL_XL")
        PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        ' The click goes through the F1 branch of ItemEvent after the action, which sets PaneLevel
        ' to 1.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' After a record is loaded, decides who may edit it. Only documents with status N or R can be
    ''' edited.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Only the after-action pass runs, and the event type is not checked, so the same rules
        ' apply after every data event of this form, such as loading a record.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            ' For N and R, the route lookup below decides the path; any other status goes straight
            ' to the approval-based check.
            If oForm.Items.Item("Status").Specific.selected.value = "N" Or oForm.Items.Item("Status").Specific.selected.value = "R" Then

                Dim sSql As String
                ' Looks for an active approval route for this form type whose approver U_AUcode
                ' matches the document's user.
                sSql = " select t1.DocEntry from " & vbLf _
                         & " [@SJ_MMSappr] t1 left join [@SJ_MMSappr2] t2 on t1.docentry = t2.docentry " & vbLf _
                         & " where isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlValue(oForm.Items.Item("User").Specific.string) & "' "
                ' Only whether any route row came back matters; the returned keys are not used.
                RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                ' When such a route exists, whether the fields can be edited is decided by
                ' App_Approve_SetItemStatus for the current user.
                If RecordSet.Length > 0 Then '存在默认审批

                    ' The decision goes through the two-argument overload to
                    ' App_Approve_SetItemStatus for the logged-in user.
                    SetItemStatus(False, oForm)
                Else '不存在默认审批 :>  检测是否需要显示批准按钮             

                    ' Without a route, only the user who created the document sees Approve2 and
                    ' can edit the matrix, remark and type fields.
                    If oForm.Items.Item("User").Specific.string = GlobalObject.sSysUserName Then
                        oForm.Items.Item("Approve2").Visible = True
                        App_ItemStatus(True, oForm)
                    Else
                        App_ItemStatus(False, oForm)
                        oForm.Items.Item("Approve2").Visible = False
                    End If

                End If
            Else
                ' Documents in any status other than N or R go through the approval-based check as
                ' well.
                SetItemStatus(False, oForm)

            End If

        End If

    End Sub


    ''' <summary>
    ''' The form is created before the menu action proceeds. Superusers and users whose form right
    ''' is F get every mode and a new empty document.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New System.Xml.XmlDocument '创建XML文件
        If pVal.BeforeAction = True Then
            Dim oForm1 As SAPbouiCOM.Form
            ' docFormXml is a manifest resource name, not XML text. GetManifestResourceStream
            ' returns Nothing when no resource has that name.
            oForm1 = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, [Assembly].GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, sTitleKeyName)
            oForm = oForm1
            ' Superusers skip the rights lookup and get a fresh document at once.
            If Not PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                ' Only a form right of exactly F grants all modes; any other returned value falls
                ' to the view-only branch.
                If PublicClass.PublicFun.Get_FormRight("MPS_PRCV", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    ' Set_FormData clears the matrix and sets the user and the date, so the form
                    ' is ready for Add.
                    Set_FormData(oForm)
                Else
                    ' Other users open in OK mode with supported modes 8 + 4 = 12, the View and
                    ' Find flags, so they can look up documents but not add them.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)

            End If
            ' The form is made visible last, after its modes and data are set.
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The Boolean argument does not decide the result. Editability comes from
    ''' App_Approve_SetItemStatus for the logged-in user.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        ' Freezing keeps the four enable changes from redrawing one at a time.
        oForm.Freeze(True)
        ' Moves focus to WL_XL before the enable state changes. App_ItemStatus repeats this click.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        ' A True result enables the editable items, and a False result disables them.
        If PublicClass.PublicFun.App_Approve_SetItemStatus(GlobalObject.sSysUserName, oForm, Connection) Then

            App_ItemStatus(True, oForm)

        Else

            App_ItemStatus(False, oForm)

        End If
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Enables or disables, as one group, the items a user may change: Mat1, Remark, WsType and
    ''' TransType. It is called from FormDataEvent directly and through the two-argument
    ''' SetItemStatus.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        ' Focus is moved to WL_XL first, because an item that has focus cannot be disabled.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("WsType").Enabled = bBoolean
        oForm.Items.Item("TransType").Enabled = bBoolean

    End Sub

    ''' <summary>
    ''' Returns True for any form without reading it.
    ''' </summary>
    Private Function LastAPPItem(ByVal oForm As SAPbouiCOM.Form) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal. For example, A'B
    ''' becomes A''B. Numbers passed through CDbl are put into the SQL without quotes.
    ''' </summary>
    Private Function SqlValue(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function


    ''' <summary>
    ''' Shows the parameter fields that fit the team of the operation, each together with its
    ''' T-prefixed partner item. A team code not listed here leaves visibility unchanged, and ISOpen
    ''' = False hides every parameter field. The first item that throws ends the sub silently, so
    ''' items after it keep their previous state.
    ''' </summary>
    Public Sub SetItemStatus(ByVal uForm As SAPbouiCOM.Form, ByVal TeamCode As String, ByVal ISOpen As Boolean)
        Try
            ' With ISOpen True, the branch is chosen by the exact team code. Each listed branch
            ' sets all 29 parameter fields together with their T partners, so the result does not
            ' depend on which team was shown before.
            If ISOpen Then

                ' Shows none of the machine, tooling or process parameter fields.
                If TeamCode = "ZA01" Then '委外加工
                    ' ZA01 hides the same 29 fields as ZK01 and as the closed case.
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZL01" Then '袜带组
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                ElseIf TeamCode = "ZB01" Then '松紧组
                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("PITTime").Visible = True
                    uForm.Items.Item("TPITTime").Visible = True
                    uForm.Items.Item("ToolNum").Visible = True
                    uForm.Items.Item("TToolNum").Visible = True


                ElseIf TeamCode = "ZD01" Then '印字组
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("ROUTNum").Visible = True
                    uForm.Items.Item("TROUTNum").Visible = True

                ElseIf TeamCode = "ZE01" Then '切边组
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False

                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                    uForm.Items.Item("McCode").Visible = True
                    uForm.Items.Item("TMcCode").Visible = True
                    uForm.Items.Item("McName").Visible = True
                    uForm.Items.Item("TMcName").Visible = True
                    uForm.Items.Item("BendNum").Visible = True
                    uForm.Items.Item("TBendNum").Visible = True
                    uForm.Items.Item("CutNum").Visible = True
                    uForm.Items.Item("TCutNum").Visible = True

                    uForm.Items.Item("UpMold").Visible = True
                    uForm.Items.Item("TUpMold").Visible = True
                    uForm.Items.Item("LowMold").Visible = True
                    uForm.Items.Item("TLowMold").Visible = True
                    uForm.Items.Item("Specoef").Visible = True
                    uForm.Items.Item("TSpecoef").Visible = True
                    uForm.Items.Item("TBendSide").Visible = True
                    uForm.Items.Item("BendSide").Visible = True

                ElseIf TeamCode = "ZF01" Then '卷摺组
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False

                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("RollView").Visible = True
                    uForm.Items.Item("TRollView").Visible = True
                    uForm.Items.Item("JoinNum").Visible = True
                    uForm.Items.Item("TJoinNum").Visible = True
                    uForm.Items.Item("JoinLgth").Visible = True
                    uForm.Items.Item("TJoinLgth").Visible = True
                    uForm.Items.Item("TSowNum").Visible = True
                    uForm.Items.Item("SowNum").Visible = True
                    uForm.Items.Item("PolLgth").Visible = True

                    uForm.Items.Item("TPolLgth").Visible = True
                    uForm.Items.Item("PolNum").Visible = True
                    uForm.Items.Item("TPolNum").Visible = True
                    uForm.Items.Item("PuSdFace").Visible = True
                    uForm.Items.Item("TPuSdFace").Visible = True
                    uForm.Items.Item("DrawFace").Visible = True
                    uForm.Items.Item("TDrawFace").Visible = True
                    uForm.Items.Item("DrawView").Visible = True
                    uForm.Items.Item("TDrawView").Visible = True
                    uForm.Items.Item("Worklgth").Visible = True
                    uForm.Items.Item("TWorklgth").Visible = True
                    uForm.Items.Item("ByBitNum").Visible = True
                    uForm.Items.Item("TByBitNum").Visible = True
                    uForm.Items.Item("AcTimes").Visible = True
                    uForm.Items.Item("TAcTimes").Visible = True
                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                ElseIf TeamCode = "ZH01" Then
                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = True
                    uForm.Items.Item("ItemArea").Visible = True
                    uForm.Items.Item("DODCode").Visible = True
                    uForm.Items.Item("TDODCode").Visible = True
                ElseIf TeamCode = "ZP01" Then '包装组
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = True
                    uForm.Items.Item("TPackLay").Visible = True
                    uForm.Items.Item("SecShape").Visible = True
                    uForm.Items.Item("TSecShape").Visible = True
                    uForm.Items.Item("PackNorm").Visible = True
                    uForm.Items.Item("TPackNorm").Visible = True
                ElseIf TeamCode = "ZJ01" Then '开扣组
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False

                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False
                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False

                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False

                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False

                    uForm.Items.Item("TScrView").Visible = True
                    uForm.Items.Item("ScrView").Visible = True
                ElseIf TeamCode = "ZK01" Then '品检组

                    uForm.Items.Item("McCode").Visible = False
                    uForm.Items.Item("TMcCode").Visible = False
                    uForm.Items.Item("McName").Visible = False
                    uForm.Items.Item("TMcName").Visible = False
                    uForm.Items.Item("PITTime").Visible = False
                    uForm.Items.Item("TPITTime").Visible = False
                    uForm.Items.Item("ToolNum").Visible = False
                    uForm.Items.Item("TToolNum").Visible = False

                    uForm.Items.Item("ROUTNum").Visible = False
                    uForm.Items.Item("TROUTNum").Visible = False
                    uForm.Items.Item("BendNum").Visible = False
                    uForm.Items.Item("TBendNum").Visible = False
                    uForm.Items.Item("CutNum").Visible = False
                    uForm.Items.Item("TCutNum").Visible = False
                    uForm.Items.Item("JoinNum").Visible = False
                    uForm.Items.Item("TJoinNum").Visible = False
                    uForm.Items.Item("JoinLgth").Visible = False
                    uForm.Items.Item("TJoinLgth").Visible = False
                    uForm.Items.Item("TSowNum").Visible = False
                    uForm.Items.Item("SowNum").Visible = False
                    uForm.Items.Item("PolLgth").Visible = False
                    uForm.Items.Item("TPolLgth").Visible = False
                    uForm.Items.Item("PolNum").Visible = False
                    uForm.Items.Item("TPolNum").Visible = False
                    uForm.Items.Item("PuSdFace").Visible = False
                    uForm.Items.Item("TPuSdFace").Visible = False
                    uForm.Items.Item("DrawFace").Visible = False
                    uForm.Items.Item("TDrawFace").Visible = False
                    uForm.Items.Item("DrawView").Visible = False
                    uForm.Items.Item("TDrawView").Visible = False
                    uForm.Items.Item("Worklgth").Visible = False
                    uForm.Items.Item("TWorklgth").Visible = False
                    uForm.Items.Item("ByBitNum").Visible = False
                    uForm.Items.Item("TByBitNum").Visible = False
                    uForm.Items.Item("DODCode").Visible = False
                    uForm.Items.Item("TDODCode").Visible = False

                    uForm.Items.Item("RollView").Visible = False
                    uForm.Items.Item("TRollView").Visible = False
                    uForm.Items.Item("PackLay").Visible = False
                    uForm.Items.Item("TPackLay").Visible = False
                    uForm.Items.Item("SecShape").Visible = False
                    uForm.Items.Item("TSecShape").Visible = False
                    uForm.Items.Item("PackNorm").Visible = False
                    uForm.Items.Item("TPackNorm").Visible = False
                    uForm.Items.Item("AcTimes").Visible = False
                    uForm.Items.Item("TAcTimes").Visible = False

                    uForm.Items.Item("UpMold").Visible = False
                    uForm.Items.Item("TUpMold").Visible = False
                    uForm.Items.Item("LowMold").Visible = False
                    uForm.Items.Item("TLowMold").Visible = False
                    uForm.Items.Item("Specoef").Visible = False
                    uForm.Items.Item("TSpecoef").Visible = False
                    uForm.Items.Item("TScrView").Visible = False
                    uForm.Items.Item("ScrView").Visible = False
                    uForm.Items.Item("TBendSide").Visible = False
                    uForm.Items.Item("BendSide").Visible = False
                    uForm.Items.Item("TItemArea").Visible = False
                    uForm.Items.Item("ItemArea").Visible = False
                End If
            Else
                ' The closed case hides every field regardless of TeamCode. The time-entry setup
                ' uses it when team, operation or process parameter is missing.
                uForm.Items.Item("McCode").Visible = False
                uForm.Items.Item("TMcCode").Visible = False
                uForm.Items.Item("McName").Visible = False
                uForm.Items.Item("TMcName").Visible = False

                uForm.Items.Item("PITTime").Visible = False
                uForm.Items.Item("TPITTime").Visible = False
                uForm.Items.Item("ToolNum").Visible = False
                uForm.Items.Item("TToolNum").Visible = False

                uForm.Items.Item("ROUTNum").Visible = False
                uForm.Items.Item("TROUTNum").Visible = False
                uForm.Items.Item("BendNum").Visible = False
                uForm.Items.Item("TBendNum").Visible = False
                uForm.Items.Item("CutNum").Visible = False
                uForm.Items.Item("TCutNum").Visible = False

                uForm.Items.Item("JoinNum").Visible = False
                uForm.Items.Item("TJoinNum").Visible = False
                uForm.Items.Item("JoinLgth").Visible = False
                uForm.Items.Item("TJoinLgth").Visible = False
                uForm.Items.Item("TSowNum").Visible = False
                uForm.Items.Item("SowNum").Visible = False
                uForm.Items.Item("PolLgth").Visible = False
                uForm.Items.Item("TPolLgth").Visible = False
                uForm.Items.Item("PolNum").Visible = False
                uForm.Items.Item("TPolNum").Visible = False
                uForm.Items.Item("PuSdFace").Visible = False
                uForm.Items.Item("TPuSdFace").Visible = False
                uForm.Items.Item("DrawFace").Visible = False
                uForm.Items.Item("TDrawFace").Visible = False
                uForm.Items.Item("DrawView").Visible = False
                uForm.Items.Item("TDrawView").Visible = False
                uForm.Items.Item("Worklgth").Visible = False
                uForm.Items.Item("TWorklgth").Visible = False
                uForm.Items.Item("ByBitNum").Visible = False
                uForm.Items.Item("TByBitNum").Visible = False
                uForm.Items.Item("DODCode").Visible = False
                uForm.Items.Item("TDODCode").Visible = False

                uForm.Items.Item("RollView").Visible = False

                uForm.Items.Item("TRollView").Visible = False
                uForm.Items.Item("PackLay").Visible = False
                uForm.Items.Item("TPackLay").Visible = False
                uForm.Items.Item("SecShape").Visible = False
                uForm.Items.Item("TSecShape").Visible = False
                uForm.Items.Item("PackNorm").Visible = False
                uForm.Items.Item("TPackNorm").Visible = False
                uForm.Items.Item("AcTimes").Visible = False
                uForm.Items.Item("TAcTimes").Visible = False

                uForm.Items.Item("UpMold").Visible = False
                uForm.Items.Item("TUpMold").Visible = False
                uForm.Items.Item("LowMold").Visible = False
                uForm.Items.Item("TLowMold").Visible = False
                uForm.Items.Item("Specoef").Visible = False
                uForm.Items.Item("TSpecoef").Visible = False
                uForm.Items.Item("TScrView").Visible = False
                uForm.Items.Item("ScrView").Visible = False
                uForm.Items.Item("TBendSide").Visible = False
                uForm.Items.Item("BendSide").Visible = False
                uForm.Items.Item("TItemArea").Visible = False
                uForm.Items.Item("ItemArea").Visible = False


            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
End Namespace
