' Handles the UI events of a SAP Business One document form that records item replacements: each
' Mat1 line, stored in @SJ_MMS010L, pairs an old item code with a new one, and Mat2, stored in
' @SJ_MMS010T, lists the parent products that use those old items. ItemEvent fills cells, reacts
' to buttons and choose-from-list picks, and runs direct SQL through PublicClass.PublicFun
' helpers. MenuEvent, RightClickEvent and FormDataEvent switch menus and lock or unlock items
' according to the Status combo and the approval setup. The FMemo combo, S or W, decides which BOM
' source fills Mat2 and whether Mat1 line cost is recomputed. Child selection forms are tied to
' this form through Form_ModuleHas and Module_FormModuleHas, which ItemEvent checks before
' anything else.
Imports SAPbouiCOM
Imports System.Reflection

Namespace MMS
Public Class MRP_ECNC : Inherits BaseForm
    Dim sTable As String = "@SJ_MMS010L"
    ''' <summary>
    ''' SQL text run once after a successful add in ADD mode; it is skipped when empty.
    ''' </summary>
    Dim sUpdateStr As String
    Public Shared sCardCode As String

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each quote, so O'Neil
    ''' becomes O''Neil. Convert.ToString turns Nothing into an empty string, so a null value yields
    ''' an empty literal rather than an error.
    ''' </summary>
    Private Shared Function SqlText(ByVal oValue As Object) As String
        Return Convert.ToString(oValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Single entry point for item events on this form. The form is looked up by FormUID, and then
    ''' the event type picks the branch. Any exception in a branch that has no local handler ends in
    ''' the status-bar message at the bottom.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim dtTemp2 As DataRow()
        Dim oForm As Form = SboApplication.Forms.Item(FormUID)

        ' Form_ModuleHas holds this form when one of its selection child forms is open. The event
        ' is then cancelled and the child is brought to the front, so the user stays on the child
        ' until it closes.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case BoEventTypes.et_FORM_RESIZE
                Case BoEventTypes.et_KEY_DOWN
                    Dim oMatrix As SAPbouiCOM.Matrix
                    ' Mat1 is fetched on every key-down, so the form must contain an item named
                    ' Mat1 or the outer Catch reports the error.
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    ' Handled before the key acts, so the arrow moves focus to the same column one
                    ' row up or down. The first row and the last visible row are the limits, and
                    ' no wrap-around happens.
                    If pVal.BeforeAction Then
                        If pVal.CharPressed = "38" Then
                            '向上箭头
                            If pVal.Row <> 1 Then
                                oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row - 1).Click(BoCellClickType.ct_Regular)
                            End If
                        ElseIf pVal.CharPressed = "40" Then
                            '向下箭头
                            If pVal.Row <> oMatrix.VisualRowCount Then
                                oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row + 1).Click(BoCellClickType.ct_Regular)
                            End If
                        End If
                    End If
                Case BoEventTypes.et_CLICK
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "DataLoad" Then
                            ' Opens the selection form from an embedded XML resource. FormCreate
                            ' returns the new form, so from here on oForm refers to the child, not
                            ' to this form.
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.ECN变更申请_选择.xml"), FormCount, "")
                            ' Records the pairing both ways: parent to child here and child to
                            ' parent in the next line. Dictionary.Add throws if the parent already
                            ' has an entry, and the outer Catch then shows that error.
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.PaneLevel = 1
                            oForm.Title = "清单 生产BOM"
                            ' SelectCr tells the child which source to list, S for production BOM
                            ' on pane 1 and W for the BOM version tables on pane 2.
                            oForm.Items.Item("SelectCr").Specific.string = "S"

                        ElseIf pVal.ItemUID = "DataLoad2" Then
                            oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.ECN变更申请_选择.xml"), FormCount, "")
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.PaneLevel = 2
                            oForm.Title = "清单 物料清单"
                            oForm.Items.Item("SelectCr").Specific.string = "W"
                        ElseIf pVal.ItemUID = "DataLoad3" Then
                            ' Refills Mat2 from the FMemo mode. Mat2 is cleared first, so the new
                            ' rows replace the old ones rather than adding to them.
                            If oForm.Items.Item("FMemo").Specific.selected.value = "S" Then
                                Dim Mat2 As Matrix
                                Mat2 = oForm.Items.Item("Mat2").Specific
                                Mat2.Clear()

                                ' The first SELECT always yields the form's own product, marked Y.
                                ' The UNION adds the other SAP BOM parents (OITT/ITT1), marked N,
                                ' whose components include an old item from this request's lines.
                                ' Lines with operation type A and lines with a blank old item are
                                ' ignored.
                                Dim sSql As String = "Select 'Y' 选择, '" & SqlText(oForm.Items.Item("PrdCode").Specific.string) & "' Code ,'" & SqlText(oForm.Items.Item("PrdName").Specific.string) & "' ItemName " & vbLf & _
                                                     "union all " & vbLf & _
                                                     "Select distinct 'N' 选择,  t1.Code,t3.ItemName  From OITT t1 left join ITT1 t2 on t1.Code = t2.Father " & vbLf & _
                                                     " left join OITM t3 on t1.Code = t3.ItemCode  " & vbLf & _
                                                     "Where t1.Code <> '" & SqlText(oForm.Items.Item("PrdCode").Specific.string) & "' and t2.Code in " & vbLf & _
                                                     " (select U_OItemCode from [@SJ_MMS010L] where  Isnull(U_OperType,'') not in ('A') and DocEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and Isnull(U_OItemCode,'') <> '')  "

                                Try
                                    oForm.Freeze(True)
                                    ' Freeze is released in Finally, so the form is redrawn even
                                    ' if the query or the data-source writes throw.
                                    dtTemp2 = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                                    Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMS010T")
                                    Mat2.FlushToDataSource()
                                    If dtTemp2.Length > 0 Then
                                        For i As Integer = 0 To dtTemp2.Length - 1
                                            ' InsertRecord(i) adds a record at position i, so the
                                            ' query rows keep their order. IIf maps DBNull to an
                                            ' empty string, because SetValue takes strings.
                                            oDBDataSource.InsertRecord(i)
                                            oDBDataSource.SetValue("U_Select", i, IIf(IsDBNull(dtTemp2(i).Item("选择")), "", dtTemp2(i).Item("选择")))
                                            oDBDataSource.SetValue("U_ItemCode", i, IIf(IsDBNull(dtTemp2(i).Item("Code")), "", dtTemp2(i).Item("Code")))
                                            oDBDataSource.SetValue("U_ItemName", i, IIf(IsDBNull(dtTemp2(i).Item("ItemName")), "", dtTemp2(i).Item("ItemName")))
                                        Next
                                        Mat2.LoadFromDataSource()
                                        Mat2.AutoResizeColumns()
                                    Else
                                        ' An empty result leaves Mat2 empty and only shows a
                                        ' status message; the Finally above still unfreezes the
                                        ' form.
                                        SboApplication.SetStatusBarMessage("未找到有效的更新对象!", BoMessageTime.bmt_Short, False)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
                                Finally
                                    oForm.Freeze(False)
                                End Try


                            ElseIf oForm.Items.Item("FMemo").Specific.selected.value = "W" Then
                                Dim Mat2 As Matrix
                                Mat2 = oForm.Items.Item("Mat2").Specific
                                Mat2.Clear()

                                ' W mode reads the custom BOM version tables instead. Only
                                ' versions flagged U_ChkBOM = 'Y' whose lines contain an old item
                                ' from this request are listed, together with the version's
                                ' DocEntry and BOM code.
                                Dim sSql As String = "Select distinct t1.DocEntry,t1.U_Father,t3.ItemName,t2.U_BOMCode From [@SJ_MMSBOMC1] t1 left join  [@SJ_MMSBOMC] t2 on t1.DocEntry = t2.DocEntry " & vbLf & _
                                                     " left join OITM t3 on t1.U_Father = t3.ItemCode  " & vbLf & _
                                                     "Where Isnull(t2.U_ChkBOM,'') = 'Y' and t1.U_ItemCode in " & vbLf & _
                                                     " (select U_OItemCode from [@SJ_MMS010L] where  Isnull(U_OperType,'') not in ('A') and DocEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and Isnull(U_OItemCode,'') <> '')  "

                                dtTemp2 = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")


                                Dim oDBDataSource As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMS010T")
                                Mat2.FlushToDataSource()
                                oForm.Freeze(True)
                                ' Unlike the S branch, no message is shown when nothing matches,
                                ' and Mat2 is simply left cleared.
                                If dtTemp2.Length > 0 Then

                                    For i As Integer = 0 To dtTemp2.Length - 1
                                        oDBDataSource.InsertRecord(i)
                                        oDBDataSource.SetValue("U_ItemCode", i, IIf(IsDBNull(dtTemp2(i).Item("U_Father")), "", dtTemp2(i).Item("U_Father")))
                                        oDBDataSource.SetValue("U_ItemName", i, IIf(IsDBNull(dtTemp2(i).Item("ItemName")), "", dtTemp2(i).Item("ItemName")))
                                        oDBDataSource.SetValue("U_BOMDoc", i, IIf(IsDBNull(dtTemp2(i).Item("DocEntry")), "", dtTemp2(i).Item("DocEntry")))
                                        oDBDataSource.SetValue("U_BOMVer", i, IIf(IsDBNull(dtTemp2(i).Item("U_BOMCode")), "", dtTemp2(i).Item("U_BOMCode")))
                                    Next
                                    Mat2.LoadFromDataSource()
                                    Mat2.AutoResizeColumns()
                                End If
                                oForm.Freeze(False)
                            End If
                        ElseIf pVal.ItemUID = "F1" Then
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            ' App_View loads the approval history for this form type and document
                            ' into the Grid before pane 2 is shown.
                            PublicClass.PublicFun.App_View(oForm.TypeEx, oForm.Items.Item("DocNum").Specific.string, "Grid", oForm, Connection)
                            oForm.PaneLevel = 2
                        ElseIf pVal.ItemUID = "Approve2" Then
                            ' Each of the approval buttons works only on a saved, unchanged
                            ' document in OK mode; in any other mode the click is cancelled with a
                            ' message.
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            oForm.Freeze(True)
                            ' Final approval. The approval helper runs and the items are locked
                            ' only when LastAPPItem has finished its SQL without an exception.
                            If LastAPPItem(oForm) Then
                                PublicClass.PublicFun.App_LastAPPItem(SboApplication, oForm, "@SJ_MMS010H", Connection)
                                App_ItemStatus(False, oForm)
                            End If
                            oForm.Freeze(False)
                        ElseIf pVal.ItemUID = "Approve" Then
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Approves the current step and then locks the editable items whatever
                            ' the helper returned.
                            PublicClass.PublicFun.App_ApproveItem(SboApplication, oForm, "@SJ_MMS010H", Connection, "")
                            App_ItemStatus(False, oForm)
                        ElseIf pVal.ItemUID = "APSend" Then
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Sends the document for approval. The items are locked only if the
                            ' helper reports success.
                            If PublicClass.PublicFun.APP_APSendItem(SboApplication, oForm, "@SJ_MMS010H", Connection) Then
                                App_ItemStatus(False, oForm)
                            End If
                        ElseIf pVal.ItemUID = "REJ" Then
                            If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Rejection; the editable items are locked afterwards in the same way
                            ' as for approval.
                            PublicClass.PublicFun.APP_REJItem(SboApplication, oForm, "@SJ_MMS010H", Connection)
                            App_ItemStatus(False, oForm)
                        ElseIf pVal.ItemUID = "F3" Then
                            oForm.PaneLevel = 3
                        ElseIf pVal.ItemUID = "LBOMCode" Then
                            Dim sBOMCode, sPrdCode As String
                            sBOMCode = Trim(oForm.Items.Item("BOMCode").Specific.string)
                            sPrdCode = oForm.Items.Item("PrdCode").Specific.string
                            ' Finds the custom BOM header for this product and BOM code, trimmed,
                            ' and opens the BOM version form positioned on that header's DocNum.
                            ' When several headers match, the first returned row is used.
                            Dim sSql As String = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & SqlText(sPrdCode) & "' and u_bomcode = '" & SqlText(sBOMCode) & "'  "
                            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                            If RecordSet.Length > 0 Then
                                oForm = PublicClass.PublicFun.FormCreate_Mgs(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("CALRAVEX.BOM版本管理.xml"), RecordSet(0).Item(0), FormCount, "", "DocNum")
                                oForm.Visible = True
                            Else
                                SboApplication.SetStatusBarMessage("未找到当前版本物料清单，请检查主数据!", BoMessageTime.bmt_Short, False)
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Before-action clicks on item 1, the platform's Add/Update button.
                        ' Rejecting them here stops the save.
                        If pVal.BeforeAction Then
                            If pVal.ItemUID = "1" And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                                '删除空行
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMS010L", oForm, "U_OItemCode", "", "U_NItemCode", "")
                                Dim Mat1 As SAPbouiCOM.Matrix
                                Mat1 = oForm.Items.Item("Mat1").Specific
                                ' Runs after empty rows have been removed, so a document whose
                                ' lines were all blank cannot be added.
                                If Mat1.VisualRowCount = 0 Then
                                    SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    Dim oDBDataSource As SAPbouiCOM.DBDataSource
                                    oDBDataSource = oForm.DataSources.DBDataSources.Add("@SJ_MMS010L")
                                End If
                            ElseIf pVal.ItemUID = "1" And oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                                '删除空行
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMS010L", oForm, "U_OItemCode", "", "U_NItemCode", "")
                                ' In update mode Mat2 is also cleaned of rows without an item code
                                ' before the save goes ahead.
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMS010T", oForm, "U_ItemCode", "", "", "")
                                Dim oDBDataSource As SAPbouiCOM.DBDataSource
                                oDBDataSource = oForm.DataSources.DBDataSources.Add("@SJ_MMS010H")

                                If oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                                    ' Status Y locks the matrix, Remark and SDate, and N unlocks
                                    ' them. SetItemStatus then lets the approver check decide the
                                    ' final state of these items.
                                    If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                                        SetItemStatus(False, oForm)
                                    ElseIf oForm.Items.Item("Status").Specific.selected.value = "N" Then
                                        SetItemStatus(True, oForm)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Case BoEventTypes.et_VALIDATE
                    If Not pVal.BeforeAction Then
                        ' Recomputes Mat1 line cost after a real change to a quantity, rate, price
                        ' or enlarge column, but only in W mode.
                        If pVal.ItemUID = "Mat1" And Not pVal.BeforeAction And pVal.ItemChanged Then
                            If (pVal.ColUID = "NewQTY" Or pVal.ColUID = "NUSDRate" Or pVal.ColUID = "NEnlPrice" Or pVal.ColUID = "NDisRate" Or pVal.ColUID = "NEnlarge") And oForm.Items.Item("FMemo").Specific.selected.value = "W" Then
                                Dim Mat1 As Matrix
                                Mat1 = oForm.Items.Item("Mat1").Specific
                                oForm.Freeze(True)
                                ' A zero NEnlarge skips the calculation, which avoids a division
                                ' by zero. Cost = NewQTY × NDisRate / 100 × NEnlPrice / NEnlarge ×
                                ' NUSDRate. For example 10 × 50 / 100 = 5, × 2 = 10, / 4 = 2.5, ×
                                ' 7 = 17.5.
                                If Mat1.Columns.Item("NEnlarge").Cells.Item(pVal.Row).Specific.string <> 0 Then
                                    If Mat1.Columns.Item("BGMod").Cells.Item(pVal.Row).Specific.selected.value = "N" Then
                                        Mat1.Columns.Item("NLineCost").Cells.Item(pVal.Row).Specific.string = ((((Mat1.Columns.Item("NewQTY").Cells.Item(pVal.Row).Specific.string * CDbl(Mat1.Columns.Item("NDisRate").Cells.Item(pVal.Row).Specific.string)) / 100) * Mat1.Columns.Item("NEnlPrice").Cells.Item(pVal.Row).Specific.string) / Mat1.Columns.Item("NEnlarge").Cells.Item(pVal.Row).Specific.string) * Mat1.Columns.Item("NUSDRate").Cells.Item(pVal.Row).Specific.string
                                    ElseIf Mat1.Columns.Item("BGMod").Cells.Item(pVal.Row).Specific.selected.value = "Y" Then
                                        ' With BGMod Y the same figure is raised by 1.5 %, so 17.5
                                        ' becomes 17.7625. SetCellWithoutValidation writes it
                                        ' without firing another validate event for NLineCost.
                                        Mat1.SetCellWithoutValidation(pVal.Row, "NLineCost", (((((Mat1.Columns.Item("NewQTY").Cells.Item(pVal.Row).Specific.string * CDbl(Mat1.Columns.Item("NDisRate").Cells.Item(pVal.Row).Specific.string)) / 100) * Mat1.Columns.Item("NEnlPrice").Cells.Item(pVal.Row).Specific.string) / Mat1.Columns.Item("NEnlarge").Cells.Item(pVal.Row).Specific.string) * Mat1.Columns.Item("NUSDRate").Cells.Item(pVal.Row).Specific.string) * 1.015)
                                    End If
                                End If
                                ' Clicking the edited cell again puts focus back where the user
                                ' was after the write to NLineCost.
                                Mat1.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular)
                                oForm.Freeze(False)
                            End If
                        End If
                    End If
                Case BoEventTypes.et_ITEM_PRESSED
                    ' Runs only after a successful add, and only while the form is still in ADD
                    ' mode at that point.
                    If pVal.ItemUID = "1" And Not pVal.BeforeAction And pVal.ActionSuccess And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                        If sUpdateStr <> "" Then
                            PublicClass.PublicFun.RecordSet(sUpdateStr, Connection, "")
                        End If
                    End If
                    If oForm.Mode <> BoFormMode.fm_FIND_MODE And pVal.ItemUID <> "" Then
                        If oForm.Items.Item(pVal.ItemUID).Type = BoFormItemTypes.it_LINKED_BUTTON And Not pVal.BeforeAction Then
                            If Not pVal.BeforeAction Then
                                Try

                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    If Not pVal.BeforeAction Then
                        ' After a choose-from-list pick, the value is copied from the first
                        ' selected row. Each copy has its own Try, so a missing field leaves that
                        ' item unchanged and does not stop the others.
                        If pVal.ItemUID = "CreateNO" Then
                            Try
                                oForm.Items.Item("CreateNO").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "PrdCode" Then

                            Try
                                ' Picking a product also fills its name and BOM code and selects
                                ' the FType and CType combos.
                                oForm.Items.Item("PrdCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PrdCode", 0)
                            Catch ex As Exception

                            End Try

                            Try
                                oForm.Items.Item("PrdName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PrdName", 0)
                            Catch ex As Exception

                            End Try

                            Try
                                oForm.Items.Item("BOMCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_BOMCode", 0)
                            Catch ex As Exception

                            End Try

                            Try
                                ' Combos are set by value with psk_ByValue, so the picked value
                                ' must match a valid value of that combo; otherwise the empty
                                ' Catch leaves it as it was.
                                oForm.Items.Item("FType").Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception

                            End Try

                            Try
                                oForm.Items.Item("CType").Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "Mat1" Then
                            Dim Mat1 As SAPbouiCOM.Matrix
                            Mat1 = oForm.Items.Item(pVal.ItemUID).Specific
                            If pVal.ColUID = "NItemCode" Then
                                Try
                                    ' Picking the new item fills its code and name, and then its
                                    ' default unit and warehouse from OITM.
                                    Mat1.Columns.Item("NItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    Mat1.Columns.Item("NItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                                Catch ex As Exception

                                End Try
                                ' A line with no old item adds a new item, not a replacement, so
                                ' its quantity defaults to 1.
                                If Mat1.Columns.Item("OItemCode").Cells.Item(pVal.Row).Specific.string = "" Then
                                    Mat1.Columns.Item("QTY").Cells.Item(pVal.Row).Specific.string = 1
                                End If
                                ' The first OITM row gives the inventory unit in column 0 and the
                                ' default warehouse in column 1. ISNULL turns a missing value into
                                ' an empty string.
                                Dim sSql As String = "select top 1 isnull(invntryuom,''),isnull(DfltWH,'')  from oitm where  ItemCode  = '" & SqlText(Trim(Mat1.Columns.Item("NItemCode").Cells.Item(pVal.Row).Specific.string)) & "' "
                                RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                                If RecordSet.Length > 0 Then
                                    Try
                                        Mat1.Columns.Item("Unit").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item(0)
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        Mat1.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = RecordSet(0).Item(1)
                                    Catch ex As Exception

                                    End Try
                                End If
                                ' Returns focus to the new item cell after the other cells of the
                                ' row were written.
                                Mat1.Columns.Item("NItemCode").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular)
                            ElseIf pVal.ColUID = "Warehouse" Then
                                Try
                                    Mat1.Columns.Item("Warehouse").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "CardCode" Then
                                Try
                                    Mat1.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    Mat1.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "OP" Then
                                Try
                                    ' For the OP column the chosen record's Code and U_Remark go
                                    ' into OP and OPName.
                                    Mat1.Columns.Item("OP").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    Mat1.Columns.Item("OPName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "BItemCode" Then
                                Try
                                    Mat1.Columns.Item("BItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                Catch ex As Exception

                                End Try
                            ElseIf pVal.ColUID = "BCardCode" Then
                                Try
                                    Mat1.Columns.Item("BCardCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles menu events while this form is the active form; every branch acts on
    ''' SboApplication.Forms.ActiveForm.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.ActiveForm
        Try
            ' After a navigation menu, both 1281 and 1282 are enabled again.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And Not pVal.BeforeAction Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            ElseIf pVal.MenuUID = "1282" And Not pVal.BeforeAction Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                ' Menus 1281 and 1282 always switch each other. After 1282, Set_FormData refills
                ' the defaults of the blank document.
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
                oForm = SboApplication.Forms.ActiveForm
                ' Adds rows to Mat1 through the helper in two calls, once with the OItemCode
                ' column and once with the NItemCode column.
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMS010L", "Mat1", oForm, "OItemCode", "")
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMS010L", "Mat1", oForm, "NItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If Not pVal.BeforeAction Then
                    ' After a row is deleted outside ADD mode, item 1 is clicked so the change is
                    ' saved at once.
                    If oForm.Mode <> BoFormMode.fm_ADD_MODE Then oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                ElseIf pVal.BeforeAction Then
                    ' The deletion goes ahead only if the user confirms. Outside ADD mode the form
                    ' is put in UPDATE mode first, so the later click on item 1 writes the change.
                    If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                    Else
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            ElseIf pVal.MenuUID = "1284" Then
                ' There is no BeforeAction test here. Menu_Cancel acts only in the before phase,
                ' and for a user-started menu it cancels the platform's own handling.
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    Menu_Cancel(pVal, BubbleEvent)
                Else
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Cancels the document with its own SQL rather than the platform's cancel. BubbleEvent is set
    ''' to False for any event that is not an inner event, so the built-in cancel never runs.
    ''' </summary>
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form
        Dim oDBDataSource As SAPbouiCOM.DBDataSource
        Dim oDBDataSource2 As SAPbouiCOM.DBDataSource
        Dim sSql As String = ""
        Dim sDocNum As String = ""
        Dim sEntry As String = ""
        Dim dtTemp As DataRow()
        Dim mat1 As SAPbouiCOM.Matrix
        Dim bFinish As Boolean = False
        oForm = SboApplication.Forms.ActiveForm()
        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMS010H")
        If pVal.InnerEvent = False Then
            BubbleEvent = False
        End If
        If pVal.BeforeAction Then
            '处理事件
            If Not oForm.Mode = BoFormMode.fm_OK_MODE Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' Checks run in this order: OK mode, not already cancelled (C), then not already
            ' changed, first in the loaded data source and then in the database.
            If Trim(oDBDataSource.GetValue("U_Status", 0)) = "C" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            If Trim(oDBDataSource.GetValue("U_ChaStatus", 0)) = "Y" Then
                SboApplication.SetStatusBarMessage("已经变更成功的单据不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            End If
            ' The database check treats a NULL U_ChaStatus as Y. So a header whose status is NULL
            ' or Y cannot be cancelled, and one with N can. It also catches a change saved after
            ' the form was loaded.
            sSql = "SELECT top 1 1  FROM [@SJ_MMS010H] WHERE DocNum = '" & SqlText(Trim(oForm.Items.Item("DocNum").Specific.String)) & "' and isnull(U_ChaStatus,'Y') = 'Y' "
            dtTemp = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
            If dtTemp.Length > 0 Then
                SboApplication.SetStatusBarMessage("已经变更成功的单据不允许取消!", BoMessageTime.bmt_Short, True)
                BubbleEvent = False
                Exit Sub
            Else
                sSql = ""
                Try
                    oForm.Freeze(True)
                    ' Sets the header status to C directly by DocNum; menu 1304 is then activated
                    ' with the aim of reloading the form so it shows the new status.
                    sSql = " UPDATE [@SJ_MMS010H] SET U_Status = 'C' WHERE DocNum = '" & SqlText(Trim(oForm.Items.Item("DocNum").Specific.String)) & "'"
                    Call PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                    SboApplication.ActivateMenuItem(1304)
                    SboApplication.SetStatusBarMessage("单据取消成功!", BoMessageTime.bmt_Short, False)
                Catch ex As Exception
                    SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
                Finally
                    oForm.Freeze(False)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' The row add and delete menus (1292 and 1293) are enabled only when Status is N and disabled
    ''' for any other status. Each menu is changed only when its state differs.
    ''' </summary>
    Public Sub RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(eventInfo.FormUID)
        If oForm.Items.Item("Status").Specific.selected.value = "N" Then
            If SboApplication.Menus.Item("1292").Enabled = False Then SboApplication.Menus.Item("1292").Enabled = True
            If SboApplication.Menus.Item("1293").Enabled = False Then SboApplication.Menus.Item("1293").Enabled = True
        Else
            If SboApplication.Menus.Item("1292").Enabled = True Then SboApplication.Menus.Item("1292").Enabled = False
            If SboApplication.Menus.Item("1293").Enabled = True Then SboApplication.Menus.Item("1293").Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Final approval step. It returns True unless one of the SQL steps or UI calls throws, in
    ''' which case the error is shown and False is returned.
    ''' </summary>
    Private Function LastAPPItem(ByVal oForm As Form) As Boolean
        Dim sSql As String = "",
            sUpdateStr As String = ""
        ' Set before the Try; any step that throws sets this to False.
        LastAPPItem = True

        '2、设置US消息提醒
        Try
            oForm.Freeze(True)
            ' Registers the message alert for this object type and document number, with the
            ' current SBO user as the sender.
            Call PublicClass.PublicFun.Set_INFM(oForm.BusinessObject.Type, oForm.Items.Item("DocNum").Specific.string, SboApplication.Company.UserName, Connection)
            If oForm.Items.Item("FMemo").Specific.selected.value = "S" Then
                ' Only for type "S": marks this product's production orders with status R or P
                ' with the request number. Orders whose DocNum appears as a goods-issue base
                ' reference are left out. Both the orders and the issues are limited by the fixed
                ' cut-off in the query.
                sSql = " update  owor set u_ecnc = 'Y',u_ecndoc = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' " & vbLf & _
                         " where ItemCode = '" & SqlText(oForm.Items.Item("PrdCode").Specific.string) & "' and Status in ('R','P') and DocNum not in " & vbLf & _
                         " (select distinct Isnull(baseref,'') from IGE1 t1 left join OIGE t2 on t1.DocEntry = t2.DocEntry  where t2.DocDate >= '2017.10.01' ) and PostDate >=  '2017.10.01' " & vbLf
                Call PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            End If

            '3、更改不同类业务的单据在审批表中的状态
            sSql = sSql & " update [SJ_MMSAPPS] set BaseStatus = N'已结算' where ObjType = '" & oForm.TypeEx & "' and BaseEntry = '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and BaseStatus = N'待确认' " & vbLf & _
                          " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算' where ObjType = '" & oForm.TypeEx & "' and BaseEntry =  '" & SqlText(oForm.Items.Item("DocNum").Specific.string) & "' and AppUser = N'" & SqlText(sSysUserName) & "' and BaseStatus = N'待确认' "
            ' Marks this form type's rows for the document as settled (已结算) where they were still
            ' pending (待确认). In the log table, only rows of the current system user are changed.
            Call PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            Return LastAPPItem
        Catch ex As Exception
            LastAPPItem = False
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        Finally
            oForm.Freeze(False)
        End Try
    End Function
    ''' <summary>
    ''' Puts a blank document into its starting state. Mat1 rows are reset, the date comes from the
    ''' database server and the user is the SBO login. Approval buttons are hidden and the matrices
    ''' and start date are made editable.
    ''' </summary>
    Private Sub Set_FormData(oForm As Form)
        Dim sDate, sUser As String

        sDate = PublicClass.PublicFun.Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName
        oForm.Freeze(True)
        ' Resets the Mat1 data source through the helper before the header defaults are written.
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MMS010L", "Mat1", oForm)
        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sDate, "@SJ_MMS010H", "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_MMS010H", "WL_XL")
        oForm.Items.Item("Approve").Visible = False
        oForm.Items.Item("Approve2").Visible = False
        oForm.Items.Item("Cancel").Visible = False
        oForm.Items.Item("APSend").Visible = False
        oForm.Items.Item("REJ").Visible = False
        oForm.Items.Item("SDate").Enabled = True
        oForm.Items.Item("Mat1").Enabled = True
        oForm.Items.Item("Mat2").Enabled = True
        ' Clicking F1 shows pane 1 and also takes focus off items that are being changed.
        oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Creates the form only in the before phase. Menu_Cancel, RightClickEvent and the other
    ''' handlers assume it exists once a user works on it.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As Form
        Dim oXmlDoc As New Xml.XmlDocument

        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "@SJ_MMS010L", "")
            ' Super users always get an editable new document. Other users get one only if their
            ' right for MRP_ECNC is F; everyone else gets a read-only form in OK mode.
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicClass.PublicFun.Get_FormRight("MRP_ECNC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    ' View and Find are combined by adding the flag values, so the form can only
                    ' browse and search existing documents.
                    oForm.SupportedModes += BoAutoFormMode.afm_Find
                End If
            Else
                Call Set_FormData(oForm)
            End If

            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Sets the editable items as one group. WL_XL is clicked first so that focus is not on an item
    ''' that is about to be disabled, which the UI API does not allow.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As Form)
        oForm.Freeze(True)
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Mat2").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("CType").Enabled = bBoolean
        oForm.Items.Item("SDate").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' The bBoolean value only briefly sets Mat1, Remark and SDate. App_ItemStatus sets them again
    ''' from the App_Approve_SetItemStatus result, which decides their final state and also that of
    ''' Mat2 and CType.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As Form)
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Items.Item("Remark").Enabled = bBoolean
        oForm.Items.Item("SDate").Enabled = bBoolean
        If PublicClass.PublicFun.App_Approve_SetItemStatus(sSysUserName, oForm, Connection) Then
            App_ItemStatus(True, oForm)
        Else
            App_ItemStatus(False, oForm)
        End If
    End Sub
    ''' <summary>
    ''' Runs after a document is loaded or saved and sets which items can be edited based on Status.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Items.Item("Status").Specific.selected.value = "N" Or oForm.Items.Item("Status").Specific.selected.value = "R" Then
                ' Looks for an active approval template for this form type that lists the
                ' document's User as an approver code.
                Dim strSql = " select t1.DocEntry from " & vbLf & _
                                                 " [@SJ_MMSappr] t1 left join [@SJ_MMSappr2] t2 on t1.docentry = t2.docentry " & vbLf & _
                                                 " where isnull(t1.u_active,'') = 'Y' and  t1.u_formtype = '" & oForm.TypeEx & "' and t2.U_AUcode = N'" & SqlText(oForm.Items.Item("User").Specific.string) & "' "
                RecordSet = PublicClass.PublicFun.RecordSet(strSql, Connection, "")
                If RecordSet.Length > 0 Then
                    ' When such a template exists, the approver check in SetItemStatus decides
                    ' whether the items stay editable.
                    SetItemStatus(False, oForm)
                Else
                    ' Without a template, only the document's own user gets the Approve2 button
                    ' and editable items, because that user approves the document directly.
                    If oForm.Items.Item("User").Specific.string = sSysUserName Then
                        oForm.Items.Item("Approve2").Visible = True
                        App_ItemStatus(True, oForm)
                    Else
                        App_ItemStatus(False, oForm)
                        oForm.Items.Item("Approve2").Visible = False
                    End If
                End If
            Else
                SetItemStatus(False, oForm)
            End If
        End If
    End Sub

End Class
End Namespace
