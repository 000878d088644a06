' Handles a two-table user document (header `@SJ_MMSOEPY`, lines `@SJ_MMSOEPY1`) that records fees
' against outsourced return lines. Lines are filled from choose-from-list picks, and each line's
' price comes from the `SJ_SetOutPrice` procedure. The line total is quantity × price, and
' `DocTotal` is the sum of all visible lines. Saving in add mode builds a follow-up `UPDATE` in
' `OnlyStr` during the before-action click and runs it only after the add succeeds. In OK mode,
' the `Create` button posts a service-type purchase return through the DI API, then writes the
' return number and created flags back to both tables. `spValItemUID` carries the last clicked
' item into the close-confirmation logic.
Imports SAPbobsCOM
Imports SAPbouiCOM
Namespace MMS
''' <summary>
''' Form controller built on `BaseForm`; the `ItemEvent` and `MenuEvent` overrides are its entry
''' points, and `FormDataEvent` and `LayoutKeyInfo` are public handlers for data and layout events.
''' </summary>
Public Class MPS_OEPY
    Inherits BaseForm

    Private sTable As String = ""
    Private sCol As String = ""
    Public Shared sCardCode As String
    ''' <summary>
    ''' SQL batch prepared while the save button's click is validated in add mode. It is cleared at
    ''' the start of every before-action click on item "1" and executed by the `et_ITEM_PRESSED`
    ''' branch once the add has succeeded.
    ''' </summary>
    Private OnlyStr As String = ""
    ''' <summary>
    ''' UID of the most recently clicked item, written on every `et_CLICK` whether before or after
    ''' action. `et_FORM_CLOSE` asks for confirmation unless this value is "2".
    ''' </summary>
    Private spValItemUID As String = ""

    ''' <summary>
    ''' Runs after a record is loaded or added. It resets defaults in add mode and, in OK mode,
    ''' decides whether `Create` is usable from the header's `U_Status` and `U_OutType`. Any
    ''' exception is swallowed, so a missing item simply leaves the remaining settings unapplied.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
        Dim DBD_Head As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
        Dim sWhere As String
        Try
            oForm.Freeze(True)
            ' Moves focus to `WL_XL` first, because SAP Business One refuses to disable the item
            ' that currently has focus, and several items are disabled below.
            oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)

            ' In add mode the default values (due date, tax code, user, date) are written again,
            ' so a freshly added form starts clean.
            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                Set_FormData(oForm)
            ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                oForm.EnableMenu("1282", True) '--添加
                oForm.EnableMenu("1281", True) '--查找
                ' Decision table for `Create`. Status "C" disables it. Otherwise it is enabled
                ' only when `U_OutType` is "B" and status is not "Y". For example, `OutType`="B"
                ' with status "N" enables it; `OutType`="A" disables it whatever the status.
                If Trim(DBD_Head.GetValue("U_Status", 0)) = "C" Then
                    oForm.Items.Item("Create").Enabled = False
                Else
                    If Trim(DBD_Head.GetValue("U_OutType", 0)) = "B" Then
                        If Trim(DBD_Head.GetValue("U_Status", 0)) = "Y" Then
                            oForm.Items.Item("Create").Enabled = False
                        Else
                            oForm.Items.Item("Create").Enabled = True
                        End If
                    Else
                        oForm.Items.Item("Create").Enabled = False
                    End If
                End If
            End If
            ' These three lines run after the mode branch in every mode, so the matrix ends up
            ' disabled even after `Set_FormData` has enabled it in add mode.
            oForm.Items.Item("FromSGDoc").Enabled = False
            oForm.Items.Item("FromOutRe").Enabled = False
            oForm.Items.Item("Mat").Enabled = False
        Catch ex As Exception

        Finally
            ' The unfreeze sits in `Finally`, so the form is redrawn even when an item lookup
            ' above throws.
            oForm.Freeze(False)
        End Try

    End Sub

    ''' <summary>
    ''' Supplies the print-layout key as the trimmed text of the `DocEntry` field on the active
    ''' form. If the item is missing, the exception is ignored and the key stays unset.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        Try
            BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Central item-event dispatcher: one `Select Case` per event type. The outer `Try` reports any
    ''' uncaught exception text in the status bar instead of letting it escape to the UI API.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sSQL As String = ""
        Dim oDataRows() As System.Data.DataRow
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' When this form has an open child selection form registered in `Form_ModuleHas`, the
        ' event is cancelled and the child is brought to the front. The method does not return
        ' here, so the `Select Case` below still runs for the same event.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                ' Choose-from-list results are handled only after the action, when the selected
                ' row is available. `Get_CHOOSE_FROM_LIST_Value` is asked for a named field of
                ' selected row 0.
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                        ' Each cell copy is wrapped in its own `Try`, so a failing field only
                        ' leaves that cell empty and the other copies still run.
                        If pVal.ColUID = "CardCode" Then
                            Try
                                oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ColUID = "SGDoc" Then
                            ' Picking a source document copies its header fields into the current
                            ' row. `DocEntry` goes to `SGDoc`, and the remaining fields give
                            ' document type, work order, sales document/line, item, route,
                            ' operation, quantities and business partner.
                            Try
                                oMatrix.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' `DocType` is written with `SetCellWithoutValidation`, which sets
                                ' the cell without raising a validate event for it.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "DocType", PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DocType", 0))
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("WODoc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_WODoc", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("SalesDoc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_SalesDoc", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("SalesLine").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_SalesLine", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("SalesLine").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_SalesLine", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_ItemName", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_RTCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("RTName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_RTName", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("OPName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_OPName", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("SQty").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_SQty", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("OutQty").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PurQty", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' The row's business partner is overwritten with the one stored on
                                ' the picked source document, replacing anything chosen through
                                ' the `CardCode` column.
                                oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("CardName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_CardName", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' Remaining quantity = `U_SQty` − `U_PurQty`, computed by
                                ' late-bound subtraction of the two returned values. For example,
                                ' 100 and 30 give `NOutQty` 70. If either value is missing, the
                                ' cell is left as it was.
                                oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_SQty", 0) - PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_PurQty", 0)
                            Catch ex As Exception

                            End Try

                            ' Keeps one empty row at the bottom. When the last visible row now has
                            ' an `SGDoc`, the grid is flushed and an empty record is appended.
                            ' `VisOrder` is then renumbered 1..Size and the grid reloaded. With 3
                            ' records, the insert at index 3 gives `VisOrder` 1,2,3,4.
                            If Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(oMatrix.VisualRowCount).Specific.string) <> "" Then
                                oMatrix = oForm.Items.Item("Mat").Specific
                                oMatrix.FlushToDataSource()
                                Dim DBD_Head1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")
                                DBD_Head1.InsertRecord(DBD_Head1.Size)
                                For n As Integer = 0 To DBD_Head1.Size - 1
                                    DBD_Head1.SetValue("VisOrder", n, n + 1)
                                Next
                                oMatrix.LoadFromDataSource()
                            End If
                        End If
                    ElseIf pVal.ItemUID = "CardCode" And pVal.BeforeAction = False Then
                        ' Header business-partner choose-from-list: copies the selected code and
                        ' name into the header fields.
                        Try
                            oForm.Items.Item("CardCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oForm.Items.Item("CardName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                    ElseIf pVal.ItemUID = "TaxCode" And pVal.BeforeAction = False Then
                        ' Tax-code choose-from-list: the picked record's `Code` and `Name` fields
                        ' fill `TaxCode` and `TaxName`.
                        Try
                            oForm.Items.Item("TaxCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oForm.Items.Item("TaxName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                        Catch ex As Exception

                        End Try
                    End If
                ' After a visible resize, the `RECT` frame is stretched to enclose `Mat` with a
                ' 5-pixel right margin and a 10-pixel bottom margin. For example, `RECT.Left`=10,
                ' `Mat.Left`=20 and `Mat.Width`=500 give width 20−10+500+5=515.
                Case BoEventTypes.et_FORM_RESIZE
                    oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                    End If

                Case BoEventTypes.et_CLICK
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                    Dim DBD_Head As SAPbouiCOM.DBDataSource
                    DBD_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                    ' Recorded before any branch, so the close handler sees the last item clicked,
                    ' including clicks that are later cancelled.
                    Me.spValItemUID = pVal.ItemUID
                    ' `CopyFrom` opens the selection form for the current business partner. It
                    ' requires add mode and a filled `CardCode`.
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        If oForm.Mode <> BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", BoMessageTime.bmt_Short, False)
                            ' This branch runs after the action, so leaving here does not cancel
                            ' anything; it only skips opening the selection form.
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择客户编码！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Dim sCardCode As String
                        sCardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                        ' The selection form is created from an embedded XML resource. It is
                        ' linked to this form in both directions, parent→child in `Form_ModuleHas`
                        ' and child→parent in `Module_FormModuleHas`, and receives the business
                        ' partner code through its `CardCode` user data source.
                        Dim findForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.委外退货费用_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, findForm.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(findForm.UniqueID, pVal.FormUID)
                        findForm.DataSources.UserDataSources.Item("CardCode").Value = sCardCode
                    ElseIf pVal.ItemUID = "1" Then
                        ' Validation for the save/OK button. All checks run before the action and
                        ' cancel the save by setting `BubbleEvent` to `False`.
                        Dim OutDoc, OutLine As String
                        Dim OrderEntryTab As New Hashtable
                        Dim OrderEntry As String = "("
                        DBD_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                        oMatrix = oForm.Items.Item("Mat").Specific
                        If pVal.BeforeAction = True Then
                            ' Cleared on every before-action click, so a stale batch from an
                            ' earlier attempt is never run after a later add.
                            OnlyStr = ""
                            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                                If Trim(oForm.Items.Item("CardCode").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("请选择供应商代码!", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                If Trim(oForm.Items.Item("TaxCode").Specific.String) = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("税码不能为空!", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' Called with the matrix, the line table and the `U_OutDoc` field
                                ' before any rows are counted, so the checks below see the grid
                                ' after that call.
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSOEPY1", oForm, "U_OutDoc", "", "", "")
                                ' A grid whose only row has no `OutDoc` counts as empty and is
                                ' rejected.
                                If oMatrix.VisualRowCount = 1 Then
                                    If oMatrix.Columns.Item("OutDoc").Cells.Item(1).Specific.string = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                                ' For each visible row, builds the key `OutDoc*OutLine` (for
                                ' example "15*2") and remembers the row's `VisOrder`. A repeated
                                ' key aborts the save, and the message names both rows. Rows with
                                ' a blank `OutDoc` still take part in the duplicate check (key "*"
                                ' when `OutLine` is also blank) but are not added to the `IN`
                                ' list.
                                For n As Integer = 1 To oMatrix.VisualRowCount
                                    If Not OrderEntryTab.ContainsKey(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(n).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(n).Specific.string)) Then
                                        OrderEntryTab.Add(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(n).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(n).Specific.string), Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(n).Specific.string))
                                        If Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(n).Specific.string) <> "" Then
                                            ' Single quotes inside the document number are doubled
                                            ' before the value is embedded in the SQL literal.
                                            OrderEntry = OrderEntry & "'" & Replace(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(n).Specific.string), "'", "''") & "',"
                                        End If
                                    Else
                                        GlobalObject.SboApplication.SetStatusBarMessage("行号-【" & OrderEntryTab.Item(Trim(oMatrix.Columns.Item("OutDoc").Cells.Item(n).Specific.string) & "*" & Trim(oMatrix.Columns.Item("OutLine").Cells.Item(n).Specific.string)) & "】与【" & Trim(oMatrix.Columns.Item("VisOrder").Cells.Item(n).Specific.string) & "】所录入的退货单行数据重复，请检查!", BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                    ' Every row must already have a control account. That account
                                    ' is filled from the cost type, so the cursor is placed on the
                                    ' `CostType` cell of the offending row.
                                    If oMatrix.Columns.Item("CtlAccount").Cells.Item(n).Specific.string = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("请选择对应的费用类型，系统会自动获取对应科目!", BoMessageTime.bmt_Short, True)
                                        oMatrix.Columns.Item("CostType").Cells.Item(n).Click(BoCellClickType.ct_Regular, 0)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                Next
                                ' The trailing '0' closes the list after its last comma and keeps
                                ' it non-empty. For example, rows 15 and 17 give ('15','17','0').
                                OrderEntry = OrderEntry & "'0')"
                                ' Not run here: the statement waits in `OnlyStr` until
                                ' `et_ITEM_PRESSED` confirms the add succeeded, so a failed add
                                ' never changes the status of the `@SJ_MMSOUDE` documents.
                                OnlyStr = "UPDATE [@SJ_MMSOUDE] SET U_Status = 'Y' WHERE DocEntry in " & OrderEntry & ""
                            ElseIf oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                                ' In update mode, a header whose status is already "Y" cannot be
                                ' saved again.
                                If Trim(DBD_Head.GetValue("U_Status", 0)) = "Y" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经收货完成，不允许修改数据！", BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    ElseIf pVal.ItemUID = "Create" And pVal.BeforeAction = False And oForm.Items.Item("Create").Enabled = True Then
                        Dim oPurReDoc As SAPbobsCOM.Documents
                        Dim oPurReDocEntry As String = ""
                        Dim List_Cardcode As New Hashtable

                        oMatrix = oForm.Items.Item("Mat").Specific
                        DBD_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                        Dim db_Detail As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")

                        ' Four preconditions: OK mode (saved and unmodified), header business
                        ' partner present, status not "Y", and a tax code present.
                        If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在确认状态下执行此操作！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(DBD_Head.GetValue("U_CardCode", 0)) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("供应商代码缺失！", BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(DBD_Head.GetValue("U_Status", 0)) = "Y" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("当前单据已经生成退货【采购退货单】，操作终止！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Trim(oForm.Items.Item("TaxCode").Specific.string) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("税码不能为空！", BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' Gathers the business partners to post for. Each key added is the header
                        ' `CardCode`, so the table holds at most that one entry. It holds it only
                        ' if some row has `LineTotal` > 0 and `U_IsCreate` not "Y"; otherwise
                        ' nothing is posted.
                        For n As Integer = 1 To oMatrix.RowCount
                            If CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(n).Specific.string) > 0 Then
                                ' `db_Detail` record n−1 is read for matrix row n, which assumes
                                ' the grid and the data source hold rows in the same order.
                                If Trim(db_Detail.GetValue("U_IsCreate", n - 1)) <> "Y" Then
                                    If Trim(oForm.Items.Item("CardCode").Specific.string) <> "" Then
                                        If Not List_Cardcode.ContainsKey(Trim(oForm.Items.Item("CardCode").Specific.string)) Then
                                            List_Cardcode.Add(Trim(oForm.Items.Item("CardCode").Specific.string), Trim(oForm.Items.Item("CardCode").Specific.string))
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' Whether the partner's price list is gross (tax-inclusive) decides which
                        ' price property the return lines get. It stays "N" when the partner or
                        ' its price list is not found.
                        Dim IsGrossPrice As String = "N"

                        sSQL = "select isnull(t1.IsGrossPrc,'N')  " & Chr(10) _
                             & "from ocrd t0   " & Chr(10) & vbTab _
                             & "inner join OPLN t1 on t0.ListNum = t1.ListNum  " & Chr(10) _
                             & "where t0.CardCode = '" & Replace(Trim(DBD_Head.GetValue("U_CardCode", 0)), "'", "''") & "' "

                        oDataRows = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                        If oDataRows.Length > 0 Then
                            IsGrossPrice = oDataRows(0).Item(0)
                        End If

                        ' Prepares `GlobalObject.SboCompany` for DI API calls. The `Finally` below
                        ' disconnects it and sets it to `Nothing` again, so each `Create` click
                        ' reconnects.
                        Call PublicClass.PublicFun.SetCompany(True, GlobalObject.SboApplication, GlobalObject.SboCompany)

                        Try
                        For Each d As DictionaryEntry In List_Cardcode
                            ' One purchase return per collected business partner. It is a
                            ' service-type document, so each line carries a description, an amount
                            ' and a G/L account instead of an item code.
                            oPurReDoc = GlobalObject.SboCompany.GetBusinessObject(BoObjectTypes.oPurchaseReturns)
                            oPurReDoc.CardCode = Trim(d.Value)
                            oPurReDoc.DocDate = Now()
                            oPurReDoc.DocDueDate = Now()
                            oPurReDoc.TaxDate = Now()
                            oPurReDoc.DocType = BoDocumentTypes.dDocument_Service
                            oPurReDoc.Comments = "基于 委外退货-费用【" & Trim(oForm.Items.Item("DocNum").Specific.String) & "】."
                            ' The `IN` list of posted `LineId`s starts with an empty literal, so
                            ' the list is valid SQL even before any line is appended. For example,
                            ' ('','1','3').
                            Dim LineId As String = "(''"
                            Dim IsNeedCopy As Boolean = False
                            For n As Integer = 1 To oMatrix.RowCount
                                ' The same filter as the collecting loop: positive line total, not
                                ' yet created, and the matching partner.
                                If Trim(oMatrix.Columns.Item("LineTotal").Cells.Item(n).Specific.string) > 0 Then
                                    If Trim(db_Detail.GetValue("U_IsCreate", n - 1)) <> "Y" Then
                                        If d.Value = Trim(oForm.Items.Item("CardCode").Specific.string) Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("正在退货第 " & n & " 行", BoMessageTime.bmt_Short, False)
                                            LineId = LineId & ",'" & Replace(Trim(oMatrix.Columns.Item("LineId").Cells.Item(n).Specific.string), "'", "''") & "'"

                                            oPurReDoc.Lines.ItemDescription = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(n).Specific.string)
                                            ' Line amount = `NOutQty` × `PriceBefDi`, for example
                                            ' 70 × 2 = 140. For gross price lists it becomes
                                            ' `PriceAfterVAT`; otherwise it is set as both
                                            ' `UnitPrice` and `LineTotal`.
                                            If IsGrossPrice = "Y" Then
                                                oPurReDoc.Lines.PriceAfterVAT = CDbl(oMatrix.Columns.Item("NOutQty").Cells.Item(n).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(n).Specific.string)
                                            Else
                                                oPurReDoc.Lines.UnitPrice = CDbl(oMatrix.Columns.Item("NOutQty").Cells.Item(n).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(n).Specific.string)
                                                oPurReDoc.Lines.LineTotal = CDbl(oMatrix.Columns.Item("NOutQty").Cells.Item(n).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(n).Specific.string)
                                            End If
                                            ' Each line is posted to its control account with the
                                            ' header tax code applied as the VAT group.
                                            oPurReDoc.Lines.AccountCode = Trim(oMatrix.Columns.Item("CtlAccount").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.VatGroup = Trim(oForm.Items.Item("TaxCode").Specific.string)
                                            ' User fields on the return line point back to the
                                            ' source document, item, work order, this document's
                                            ' `DocNum` and the matrix `LineId`, so the return can
                                            ' be traced to this record.
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_SGDoc").Value = Trim(oMatrix.Columns.Item("SGDoc").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_UItemCode").Value = Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_UItemName").Value = Trim(oMatrix.Columns.Item("ItemName").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_OWORNO").Value = Trim(oMatrix.Columns.Item("WODoc").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_OUDEDoc").Value = Trim(oForm.Items.Item("DocNum").Specific.String)
                                            oPurReDoc.Lines.UserFields.Fields.Item("U_OUDELine").Value = Trim(oMatrix.Columns.Item("LineId").Cells.Item(n).Specific.string)
                                            oPurReDoc.Lines.Add()
                                        End If
                                    End If
                                End If
                            Next
                            LineId = LineId + ")"
                            Dim Ret As Integer
                            Dim [error] As String
                            ' When the DI `Add` fails, the SDK error is shown and the method
                            ' leaves. The `Finally` still disconnects the company, but the
                            ' completion message and reload are skipped.
                            If oPurReDoc.Add <> 0 Then
                                [error] = ""
                                GlobalObject.SboCompany.GetLastError(Ret, [error])
                                GlobalObject.SboApplication.SetStatusBarMessage("创建失败!  " & [error], SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            Else
                                ' The new return's `DocEntry` is used to look up its `DocNum` in
                                ' ORPD, and that number is written back.
                                GlobalObject.SboCompany.GetNewObjectCode(oPurReDocEntry)
                                Dim strsql As String
                                Dim sDataRow() As System.Data.DataRow
                                strsql = "SELECT DocNum FROM ORPD WHERE DocEntry = '" & Replace(oPurReDocEntry, "'", "''") & "'"
                                sDataRow = PublicClass.PublicFun.Get_DataRow(strsql, GlobalObject.Connection, "")
                                Dim sDocEntry As String = Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''")
                                Dim sPurReDocNum As String = Replace(Trim(sDataRow(0).Item(0)), "'", "''")
                                ' Because the partner table can only hold the header partner, the
                                ' count here is 1 and the header's `U_PurREDoc` update is prefixed
                                ' to the batch.
                                If List_Cardcode.Count = 1 Then
                                    sSQL = " update [@SJ_MMSOEPY] set U_PurREDoc = '" & sPurReDocNum & "' where DocEntry = '" & sDocEntry & "' "
                                End If
                                ' Marks the posted lines as created and stamps them with the
                                ' return number. The header status becomes "Y" only when no line
                                ' with `U_IsCreate` other than "Y" is left. For example, with 3
                                ' lines of which 2 were done earlier and 1 now, the count is 0, so
                                ' the status becomes "Y".
                                sSQL = sSQL & " update [@SJ_MMSOEPY1] set U_IsCreate = N'Y', U_PurREDoc = '" & Replace(sDataRow(0).Item(0), "'", "''") & "' where DocEntry = '" & sDocEntry & "' and LineId in " & LineId & "" & Chr(10) _
                                    & " DECLARE @IsPur AS BIT = 1  " & Chr(10) _
                                    & " IF (SELECT COUNT(*) FROM [@SJ_MMSOEPY1] WHERE ISNULL(U_IsCreate,'N') <> 'Y' and DocEntry = '" & sDocEntry & "') = 0 " & Chr(10) _
                                    & " SET @IsPur = 0 " & Chr(10) _
                                    & " ELSE " & Chr(10) _
                                    & " SET @IsPur = 1 " & Chr(10) _
                                    & " IF @IsPur = 0 " & Chr(10) _
                                    & " UPDATE [@SJ_MMSOEPY] SET U_Status = 'Y' WHERE DocEntry = '" & sDocEntry & "' "
                                ' All statements go to the database as one batch through the
                                ' shared connection.
                                PublicClass.PublicFun.RecordSet(sSQL, GlobalObject.Connection, "")
                            End If
                        Next

                        Finally
                        ' Always runs after the posting loop, whether it finished, failed or
                        ' threw.
                        If GlobalObject.SboCompany.Connected Then
                            GlobalObject.SboCompany.Disconnect()
                        End If
                        GlobalObject.SboCompany = Nothing
                        GC.Collect()
                        End Try

                        ' After posting, the form reloads the same document: it switches to find
                        ' mode, enters `DocNum` and presses "1". This refires `FormDataEvent`, so
                        ' `Create` is re-evaluated against the new status.
                        GlobalObject.SboApplication.MessageBox("操作完毕!", 1, "Ok", "", "")
                        Dim strFindDoc As String = oForm.Items.Item("DocNum").Specific.string
                        oForm.Freeze(True)
                        oForm.Mode = BoFormMode.fm_FIND_MODE
                        oForm.Items.Item("DocNum").Enabled = True
                        oForm.Items.Item("DocNum").Specific.string = strFindDoc
                        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                        oForm.Items.Item("DocNum").Enabled = False
                        oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                        oForm.Freeze(False)

                    End If
                ' Validation is handled only after the edit has been accepted.
                Case BoEventTypes.et_VALIDATE
                    If pVal.Before_Action = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                        ' When the header due date changes and rows exist, the user is asked
                        ' whether to copy it into every row. Answering no sets `BubbleEvent` to
                        ' `False` and stops.
                        If pVal.ItemUID = "DocDueDate" And pVal.ItemChanged = True Then
                            If oMatrix.RowCount > 0 Then
                                If (PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "是否根据新交货日期更新现有表行，?", "Do you want to update on the new delivery date?", "是", "否", "Yes", "No")) Then
                                    oForm.Freeze(True)
                                    For i As Integer = 1 To oMatrix.RowCount
                                        oMatrix.Columns.Item("DocDueDate").Cells.Item(i).Specific.string = oForm.Items.Item("DocDueDate").Specific.string
                                    Next
                                    oForm.Freeze(False)
                                Else
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If

                        ElseIf pVal.ItemUID = "Mat" Then
                            Dim DBD_Head1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")
                            ' The grid is flushed first so the data-source reads below see the
                            ' value just typed.
                            oMatrix.FlushToDataSource()
                            If pVal.ColUID = "CostType" And pVal.ItemChanged = True Then
                                ' The cost type is looked up by `Name` in `@SJ_MMSFEET`, and the
                                ' first selected column, `U_AccCrd`, becomes the row's
                                ' `CtlAccount`. If no row matches, the account is left unchanged.
                                Dim strSql As String = "SELECT TOP 1   ISNULL(U_AccCrd,'') 借方总账科目,ISNULL(U_ACCDBT,'') 贷方总账科目 FROM [@SJ_MMSFEET] WHERE Name = '" & Replace(Trim(oMatrix.Columns.Item("CostType").Cells.Item(pVal.Row).Specific.string), "'", "''") & "'"
                                Dim DataRows() As System.Data.DataRow = PublicClass.PublicFun.Get_DataRow(strSql, GlobalObject.Connection, "")
                                If DataRows.Length > 0 Then
                                    oMatrix.Columns.Item("CtlAccount").Cells.Item(pVal.Row).Specific.string = DataRows(0).Item(0)
                                End If
                            ElseIf pVal.ColUID = "PriceBefDi" And pVal.ItemChanged = True Then
                                ' `LineTotal` = `NOutQty` × `PriceBefDi`, with a blank cell
                                ' treated as 0. `DocTotal` is then re-summed over all visible
                                ' rows, for example 140 + 60 = 200.
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", (CDbl(IIf(Trim(oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string)) * CDbl(IIf(Trim(oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))))
                                Dim TotalSum As Double = 0
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    TotalSum = TotalSum + CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalSum
                            ElseIf pVal.ColUID = "NOutQty" And pVal.ItemChanged = True Then
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", (CDbl(IIf(Trim(oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string)) * CDbl(IIf(Trim(oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string) = "", 0, oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))))
                                Dim TotalSum As Double = 0
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    TotalSum = TotalSum + CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalSum
                            ElseIf (pVal.ColUID = "Acreage" Or pVal.ColUID = "Weight") And pVal.ItemChanged = True Then
                                ' Area or weight changes re-price the row through
                                ' `SJ_SetOutPrice`, but only when a settlement way (`U_SetWay`) is
                                ' set. The procedure receives partner, item, operation, settlement
                                ' way, type, area, weight, remaining quantity and base time.
                                If Trim(DBD_Head1.GetValue("U_SetWay", pVal.Row - 1)) <> "" Then
                                    Try
                                        oForm.Freeze(True)
                                        Try
                                            sSQL = ("EXEC SJ_SetOutPrice '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_ItemCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_OPCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_SetWay", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_AffiType", pVal.Row - 1)), "'", "''") & "'," & CDbl(DBD_Head1.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_BaseTime", pVal.Row - 1))) & ""
                                            oDataRows = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                            ' The returned price is used only when the first
                                            ' column is non-blank and the second is non-zero; any
                                            ' other result sets the price to 0. If the call
                                            ' throws, the inner `Try` leaves the price as it was.
                                            If oDataRows.Length > 0 AndAlso Trim(oDataRows(0).Item(0)) <> "" AndAlso CDbl(oDataRows(0).Item(1)) <> 0 Then
                                                DBD_Head1.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(oDataRows(0).Item(1)))
                                            Else
                                                DBD_Head1.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        ' The grid is reloaded so the new price shows before
                                        ' `LineTotal` and `DocTotal` are recalculated from the
                                        ' grid cells.
                                        oMatrix.LoadFromDataSource()
                                        oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))
                                        Dim TotalSum As Double = 0
                                        For i As Integer = 1 To oMatrix.VisualRowCount
                                            TotalSum = TotalSum + CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                        Next
                                        oForm.Items.Item("DocTotal").Specific.String = TotalSum
                                    Catch ex As Exception

                                    Finally
                                        oForm.Freeze(False)
                                    End Try
                                End If
                            End If
                            ' Refreshes the form after any matrix validation, whichever column
                            ' changed.
                            oForm.Refresh()
                        End If
                    End If
                ' Choosing a settlement way in the grid re-prices the row exactly as an area or
                ' weight change does.
                Case BoEventTypes.et_COMBO_SELECT
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim DBD_Head As SAPbouiCOM.DBDataSource
                    DBD_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
                    Dim DBD_Head1 As SAPbouiCOM.DBDataSource
                    DBD_Head1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY1")
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" And pVal.BeforeAction = False Then
                        ' The grid is flushed so the data-source record holds the newly selected
                        ' settlement way before the procedure call reads it.
                        oMatrix.FlushToDataSource()
                        If (pVal.ColUID = "SetWay" AndAlso Trim(DBD_Head1.GetValue("U_SetWay", pVal.Row - 1)) <> "") And pVal.ItemChanged = True Then
                            Try
                                oForm.Freeze(True)
                                sSQL = ("EXEC SJ_SetOutPrice '" & Replace(Trim(oForm.Items.Item("CardCode").Specific.String), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_ItemCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_OPCode", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_SetWay", pVal.Row - 1)), "'", "''") & "','" & Replace(Trim(DBD_Head1.GetValue("U_AffiType", pVal.Row - 1)), "'", "''") & "'," & CDbl(DBD_Head1.GetValue("U_Acreage", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_Weight", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_NOutQty", pVal.Row - 1)) & "," & CDbl(DBD_Head1.GetValue("U_BaseTime", pVal.Row - 1))) & ""

                                oDataRows = PublicClass.PublicFun.Get_DataRow(sSQL, GlobalObject.Connection, "")
                                If oDataRows.Length > 0 AndAlso Trim(oDataRows(0).Item(0)) <> "" AndAlso CDbl(oDataRows(0).Item(1)) <> 0 Then
                                    DBD_Head1.SetValue("U_PriceBefDi", pVal.Row - 1, CDbl(oDataRows(0).Item(1)))
                                Else
                                    DBD_Head1.SetValue("U_PriceBefDi", pVal.Row - 1, 0)
                                End If
                                oMatrix.LoadFromDataSource()
                                oMatrix.SetCellWithoutValidation(pVal.Row, "LineTotal", CDbl(oMatrix.Columns.Item("NOutQty").Cells.Item(pVal.Row).Specific.string) * CDbl(oMatrix.Columns.Item("PriceBefDi").Cells.Item(pVal.Row).Specific.string))
                                Dim TotalSum As Double = 0
                                For i As Integer = 1 To oMatrix.VisualRowCount
                                    TotalSum = TotalSum + CDbl(oMatrix.Columns.Item("LineTotal").Cells.Item(i).Specific.string)
                                Next
                                oForm.Items.Item("DocTotal").Specific.String = TotalSum
                            Catch ex As Exception

                            Finally
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If
                ' Link arrows open the linked document or master data only when a matching record
                ' exists.
                Case BoEventTypes.et_MATRIX_LINK_PRESSED
                    Dim oMatrix As SAPbouiCOM.Matrix
                    oMatrix = oForm.Items.Item("Mat").Specific
                    If pVal.ItemUID = "Mat" Then
                        If pVal.ColUID = "SGDoc" And pVal.BeforeAction = False Then
                            ' The `SGDoc` link checks that the entry exists in `@SJ_MMSDSPH`, then
                            ' opens the embedded form in find mode on that `DocEntry` through
                            ' `FormCreate_NC`.
                            sSQL = " select DocEntry from [@SJ_MMSDSPH] where DocEntry = '" & Replace(oMatrix.Columns.Item("SGDoc").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"

                            ' The result is kept in the shared `GlobalObject.RecordSet` and read
                            ' as an array of rows, so other code using that global sees this
                            ' query's rows afterwards.
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                FormCreate_NC(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.生产施工单.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "", "DocEntry")
                            End If
                        ElseIf pVal.ColUID = "RTCode" And pVal.BeforeAction = False Then
                            sSQL = " select Code from [@SJ_MMSROUM] where Code = '" & Replace(oMatrix.Columns.Item("RTCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                Dim Module_oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工艺设置.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "RTCode", MMS_INIT.sTitleKeyName)
                                Module_oForm.Visible = True
                            End If
                        ElseIf pVal.ColUID = "OPCode" And pVal.BeforeAction = False Then
                            sSQL = " select Code from [@SJ_MMSOPRE] where Code = '" & Replace(oMatrix.Columns.Item("OPCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                Dim Module_oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工序资源设置.xml"), GlobalObject.RecordSet(0).Item(0), GlobalObject.FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                                ' The operation master form gets a click on its `F1` item before
                                ' it is made visible.
                                Module_oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
                                Module_oForm.Visible = True
                            End If
                        End If
                    End If
                Case BoEventTypes.et_ITEM_PRESSED
                    ' Runs only after a successful add. It first executes the deferred batch built
                    ' during validation, then writes fresh defaults for the next record.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = BoFormMode.fm_ADD_MODE Then
                        Try
                            If OnlyStr <> "" Then
                                PublicClass.PublicFun.RecordSet(OnlyStr, GlobalObject.Connection, "")
                            End If
                            Set_FormData(oForm)
                        Catch ex As Exception
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
                        End Try
                    End If
                Case BoEventTypes.et_FORM_CLOSE
                    ' Closing is intercepted unless the last clicked item was "2". The close is
                    ' cancelled and the user is asked to confirm; confirming hides the form,
                    ' clicks "2" and clears `spValItemUID`. Any other answer leaves the form open.
                    If Me.spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            oForm.Visible = True
                            If GlobalObject.SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消", "") = 1 Then
                                oForm.Visible = False
                                oForm.Items.Item("2").Click(BoCellClickType.ct_Regular)
                                Me.spValItemUID = ""
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Case BoEventTypes.et_DOUBLE_CLICK
                    ' Double-clicking a `CostType` cell offers to copy that cost type into every
                    ' row that has an `ItemCode`. Empty rows are left untouched.
                    If pVal.ItemUID = "Mat" And pVal.BeforeAction = False And pVal.ColUID = "CostType" And pVal.Row > 0 Then
                        If (GlobalObject.SboApplication.MessageBox("是否自动将当前费用类型更新到其他行？", 1, "是", "否", "取消")) = 1 Then
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
                            Dim CostType As String = oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string
                            For n As Integer = 1 To oMatrix.VisualRowCount
                                If Trim(oMatrix.Columns.Item("ItemCode").Cells.Item(n).Specific.string) <> "" Then
                                    oMatrix.Columns.Item(pVal.ColUID).Cells.Item(n).Specific.string = CostType
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the add and find menu entries so the entry for the current mode is disabled, and
    ''' writes defaults when the user switches to add. For menu 1293, a user-initiated action is
    ''' cancelled before it happens, while inner (programmatic) events pass through.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        ' Menus 1288–1291 are the standard record-navigation entries; after moving between
        ' records, both add and find become available again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True) '--添加
            oForm.EnableMenu("1281", True) '--查找
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", False) '--添加
            oForm.EnableMenu("1281", True) '--查找
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True) '--添加
            oForm.EnableMenu("1281", False) '--查找
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = True Then
            try
                If pVal.InnerEvent = False Then
                    BubbleEvent = False
                End If
            catch ex as Exception

            end try
        End If
    End Sub

    ''' <summary>
    ''' Opens the form from an embedded XML resource before the menu action proceeds. Super users
    ''' and users whose `MPS_OEPY` right is "F" get all modes and add-mode defaults. Everyone else
    ''' gets an OK-mode form whose supported modes are the view flags plus 4.
    ''' </summary>
    Public Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim xmldoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)

            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_OEPY", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes = (oForm.SupportedModes + 4)
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Writes add-mode defaults. The due date is tomorrow, computed as today at midnight plus one
    ''' day and formatted `yyyyMMdd`, the string form `DBDataSource.SetValue` accepts for dates. The
    ''' tax code defaults to "J0", focus goes to `CardCode`, and `Create` is disabled until the
    ''' record is saved.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim DocDueDate As String
        Dim day As Integer = 4
        Dim number As Double = 1
        Dim dDueDate As Date = Now()
        dDueDate = DateAdd(DateInterval.Day, number, dDueDate.Date)
        DocDueDate = Trim(dDueDate.ToString("yyyyMMdd"))
        Dim DBD_Head As SAPbouiCOM.DBDataSource
        DBD_Head = oForm.DataSources.DBDataSources.Item("@SJ_MMSOEPY")
        oForm.Freeze(True)
        oForm.Items.Item("Mat").Enabled = True
        ' `DocUser` gets the system user name and `DocDate` gets the value 0, each passed to
        ' `Set_ItemValue` together with the `WL_XL` item.
        Call PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.sSysUserName, "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")

        DBD_Head.SetValue("U_DocDueDate", 0, DocDueDate)
        oForm.Items.Item("TaxCode").Specific.string = "J0"
        oForm.Items.Item("CardCode").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item("Create").Enabled = False
        oForm.Freeze(False)

    End Sub
    ''' <summary>
    ''' Enables or disables the matrix, moving focus to `WL_XL` first so the matrix is not the
    ''' focused item when it is disabled.
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat").Enabled = bBoolean
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a form from an XML stream and loads one record into it. The form's uid is made unique
    ''' by appending "_" and `FormCount` (for uid "X" and count 5, the result is "X_5"). `FormCount`
    ''' is passed `ByRef`, so the caller's counter moves to 6.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As System.IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")
        Dim xmldoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim docFormXml As String
        Dim newUniqueID As String
        Dim SR As System.IO.StreamReader

        SR = New System.IO.StreamReader(FileStream)
        docFormXml = SR.ReadToEnd
        xmldoc.LoadXml(docFormXml)
        newUniqueID = xmldoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        xmldoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = newUniqueID
        FormCount = FormCount + 1
        ' `LoadBatchActions` creates the form from the edited XML; it is then fetched by the new
        ' uid.
        SBO_Application.LoadBatchActions(xmldoc.InnerXml)
        oForm = SBO_Application.Forms.Item(newUniqueID)
        oForm.Freeze(True)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = newUniqueID Then

            End If
        End If
        ' In find mode the key field is enabled, filled with `sDoc` and searched by pressing "1".
        ' It is then locked again, so the form shows that record with a read-only key.
        oForm.Mode = BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True

        oForm.Items.Item(sItemUID).Specific.string = sDoc

        oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        oForm.Freeze(False)

        oForm.Visible = True
    End Sub
End Class
End Namespace
