' Drives an SAP Business One inspection form whose header lives in the @SJ_ONIR data source and
' whose detail rows live in matrix Mat1 bound to @SJ_ONIR1. MenuEvent_FormCreate builds and stamps
' a new form, and ItemEvent then reacts to its events: it recomputes quantities, stamps check
' time, fills rows from choose-from-list picks and moves focus with the arrow keys. Child forms
' opened from it are tracked in the shared Form_ModuleHas and Module_FormModuleHas maps, which
' lock the parent until the child closes. On that close, the parent reloads its document and
' reselects the row saved in PvalRows.
Namespace MMS
Public Class SJ_ONIR
    Inherits BaseForm
#Region "单头"
    Public Shared sProCode As String
#End Region
#Region "保存行号"
    Public Shared sPvalRow As String
    ''' <summary>
    ''' Keyed by form UniqueID, holding the PvalRow text captured when button "1" was pressed on
    ''' that form; the form-close branch reads it back for the closing form's UID.
    ''' </summary>
    Private Shared PvalRows As New System.Collections.Generic.Dictionary(Of String, String)
#End Region


    ''' <summary>
    ''' Single entry point for every item event of these forms; each branch filters on event type,
    ''' item UID and BeforeAction. Any exception escaping a branch ends in the status-bar message at
    ''' the bottom rather than reaching SAP.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim DBD_Temp As SAPbouiCOM.DBDataSource, Mat_Temp As SAPbouiCOM.Matrix
        ''<<<<<<<<<<<<加载初始设定>>>>>>>>>>>>>>>>
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' A form listed here as a parent has an open child form, so the event is refused and focus
        ' jumps to the child; the branches below still run for the event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            ''-----------------VALIDATE----------------------
            If pVal.EventType = SAPbouiCOM.BoEventTypes.et_VALIDATE Then
                If pVal.BeforeAction = False Then
                    ' After either good-quantity field changes, the leftover is SQty minus both
                    ' good fields and the pass rate uses GoodQty only: SQty 100, GoodQty 90,
                    ' GoodQty2 5 gives LQty 5 and PassRate 90.
                    If pVal.ItemUID = "GoodQty" OrElse pVal.ItemUID = "GoodQty2" Then
                        If pVal.ItemChanged = True Then
                            DBD_Temp = oForm.DataSources.DBDataSources.Item("@SJ_ONIR")
                            DBD_Temp.SetValue("U_LQty", 0, CDbl(oForm.Items.Item("SQty").Specific.string) - (CDbl(oForm.Items.Item("GoodQty").Specific.string) + CDbl(oForm.Items.Item("GoodQty2").Specific.string)))
                            DBD_Temp.SetValue("U_PassRate", 0, CDbl(oForm.Items.Item("GoodQty").Specific.string) / CDbl(oForm.Items.Item("SQty").Specific.string) * 100)
                        End If
                    ElseIf pVal.ItemUID = "LQty" Then
                        If pVal.ItemChanged = True Then
                            DBD_Temp = oForm.DataSources.DBDataSources.Item("@SJ_ONIR")
                            DBD_Temp.SetValue("U_GoodQty", 0, CDbl(oForm.Items.Item("SQty").Specific.string) - (CDbl(oForm.Items.Item("GoodQty2").Specific.string) + CDbl(oForm.Items.Item("LQty").Specific.string)))
                            DBD_Temp.SetValue("U_PassRate", 0, CDbl(oForm.Items.Item("GoodQty").Specific.string) / CDbl(oForm.Items.Item("SQty").Specific.string) * 100)
                        End If
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                Dim tHour As String = ""
                Dim tMinute As String = ""
                ' Pads hour and minute to two digits so the joined time has four: 9:05 becomes
                ' "09" & "05" = "0905".
                If Len(CStr(Now().Hour)) = 1 Then
                    tHour = "0" & Now().Hour
                Else
                    tHour = Now().Hour
                End If
                If Len(CStr(Now().Minute)) = 1 Then
                    tMinute = "0" & Now().Minute
                Else
                    tMinute = Now().Minute
                End If

                DBD_Temp = oForm.DataSources.DBDataSources.Item("@SJ_ONIR")
                If pVal.BeforeAction = False And pVal.ItemUID = "FResult" Then
                    ' A "N" result only stamps the check time and date.
                    If Trim(DBD_Temp.GetValue("U_FResult", 0)) = "N" Then
                        Dim tDate As String
                        tDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                        oForm.Freeze(True)
                        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, tHour & tMinute, "@SJ_ONIR", "WL_XL") ''检验时间
                        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, tDate, "@SJ_ONIR", "WL_XL") ''检验日期
                        Dim dbs_Head As SAPbouiCOM.DBDataSource
                        dbs_Head = oForm.DataSources.DBDataSources.Item("@SJ_ONIR")
                        oForm.Freeze(False)
                    ElseIf Trim(DBD_Temp.GetValue("U_FResult", 0)) = "Y" Then
                        Dim tDate As String
                        tDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
                        oForm.Freeze(True)
                        Try
                        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, tHour & tMinute, "@SJ_ONIR", "WL_XL") ''检验时间
                        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, tDate, "@SJ_ONIR", "WL_XL") ''检验日期
                        Dim dbs_Head As SAPbouiCOM.DBDataSource
                        dbs_Head = oForm.DataSources.DBDataSources.Item("@SJ_ONIR")
                        dbs_Head.SetValue("U_GoodQty", 0, CDbl(oForm.Items.Item("ChkQty").Specific.string))
                        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, tDate, "@SJ_ONIR", "WL_XL") ''检验日期
                        Finally
                        oForm.Freeze(False)
                        End Try
                    End If
                End If

            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                Mat_Temp = oForm.Items.Item("Mat1").Specific
                If Not pVal.BeforeAction Then
                    ' Each column fill is wrapped on its own so that a missing column or CFL field
                    ' skips only that cell. FieldType is a combo, so it is selected by value
                    ' rather than written as text.
                    If pVal.ItemUID = "Mat1" And pVal.ColUID = "DetePro" Then
                        Try : Mat_Temp.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0) : Catch ex As Exception : End Try
                        Try : Mat_Temp.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0) : Catch ex As Exception : End Try
                        Try : Mat_Temp.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0) : Catch ex As Exception : End Try
                        Try : Mat_Temp.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0) : Catch ex As Exception : End Try
                        Try : Mat_Temp.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue) : Catch ex As Exception : End Try
                        Try
                            ' Once the picked row has a DetePro code, a blank row is added at the
                            ' end and the matrix is flushed so the data source holds the new row.
                            ' The Finally puts the cursor back on the picked row's DetePro cell
                            ' whether or not a row was added.
                            If Mat_Temp.VisualRowCount > 0 Then
                                If Trim(Mat_Temp.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                    Mat_Temp.AddRow(1, -1)
                                    Mat_Temp.FlushToDataSource()
                                End If
                            End If
                        Catch ex As Exception
                        Finally
                            Mat_Temp.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        End Try
                    ElseIf pVal.ItemUID = "CheckUser" Then
                        Try : oForm.Items.Item("CheckUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0) : Catch ex As Exception : End Try
                    ElseIf pVal.ItemUID = "BadRes" Then
                        Try : oForm.Items.Item("BadRes").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0) : Catch ex As Exception : End Try
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                ' Copying is allowed only in add mode. The new child form is registered both ways,
                ' parent to child and child to parent, which engages the lock at the top of this
                ' method and lets the close branch find the parent.
                If pVal.ItemUID = "CopyFrom" And Not pVal.BeforeAction Then
                    If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Exit Sub
                    End If
                    oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购订单列表.xml"), GlobalObject.FormCount, "")
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                ElseIf pVal.ItemUID = "LChkPDoc" And Not pVal.BeforeAction Then
                    ' Single quotes in the typed value are doubled so it stays inside the SQL
                    ' literal. The lookup only confirms the entry exists before another form is
                    ' opened with the found DocEntry as its key.
                    Dim sql = " select TOP 1 DocEntry from [@SJ_PURC] where DocEntry = '" & Replace(CStr(oForm.Items.Item("ChkPDoc").Specific.string), "'", "''") & "'"
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sql, GlobalObject.Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        oForm = PublicClass.PublicFun.FormCreate_Mgs(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DRATETEC.采购送检单.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "", "DocNum")
                        oForm.Visible = True
                    End If
                End If
                ' Runs before button "1" acts in add or update mode, so the row is captured and
                ' Mat1 is passed to the shared helper, keyed on U_DetePro, before the save
                ' happens.
                If pVal.BeforeAction Then
                    If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                        ' The row number is kept so the row can be reselected after a child form
                        ' closes. The field is Shared, so all open instances of this form use one
                        ' value; a copy is kept per form for its close handler.
                        sPvalRow = Trim(oForm.Items.Item("PvalRow").Specific.String)
                        PvalRows(oForm.UniqueID) = sPvalRow
                        PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_ONIR1", oForm, "U_DetePro", "", "", "")
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                If pVal.BeforeAction Then
                    ' Only a form registered as a child in Module_FormModuleHas triggers the
                    ' parent refresh.
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        Dim oParentForm = GlobalObject.SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        Dim Mat1 As SAPbouiCOM.Matrix = oParentForm.Items.Item("Mat1").Specific
                        Dim sDocNum As String = Trim(oParentForm.Items.Item("DocNum").Specific.String)
                        Dim sRow As String = ""
                        ' A missing entry leaves sRow as Nothing, which VB compares equal to "",
                        ' so no row is reselected.
                        PvalRows.TryGetValue(pVal.FormUID, sRow)
                        ' The parent key must be read from Module_FormModuleHas before that entry
                        ' is removed on the next line. Both removals happen before the Try, so the
                        ' parent is unlocked even if the refresh fails.
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        Module_FormModuleHas.Remove(pVal.FormUID)
                        Try
                            oParentForm.Freeze(True)
                            oParentForm.Refresh()
                            ' With a document number present, the parent is put in find mode,
                            ' given that number and sent button "1", which reloads the saved
                            ' document including changes made through the child.
                            If sDocNum <> "" Then
                                oParentForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                                oParentForm.Items.Item("DocNum").Enabled = True
                                oParentForm.Items.Item("DocNum").Specific.String = sDocNum
                                oParentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                If sRow <> "" Then
                                    Mat1.SelectRow(sRow, True, True)
                                End If
                            End If
                        Catch ex As Exception

                        Finally
                            oParentForm.Freeze(False)
                        End Try
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                ' After "1" in add mode, an empty ItemCode closes the form.
                If pVal.ItemUID = "1" And Not pVal.BeforeAction Then
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        If Trim(oForm.Items.Item("ItemCode").Specific.String) = "" Then
                            oForm.Close()
                        End If
                    End If
                End If
            ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN Then
                Dim MatRow As Integer = 0
                Dim Mat1 As SAPbouiCOM.Matrix
                Mat1 = oForm.Items.Item("Mat1").Specific
                '<<<<<<<<<<<<<<<<<<<<<<<<上下文切换>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
                If pVal.CharPressed = "40" And Not pVal.BeforeAction Then
                    '↓
                    Try
                        Try
                            ' GetCellFocus throws when no cell has focus; focus is then placed on
                            ' row 1 of Data and the key is swallowed. With no rows it falls
                            ' through, and the next GetCellFocus error is absorbed by the empty
                            ' outer Catch.
                            MatRow = Mat1.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If Mat1.VisualRowCount > 0 Then
                                Mat1.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(MatRow) Then
                            MatRow = 0
                        Else
                            ' Wraps from the last row to the top: with 5 visible rows, row 5
                            ' becomes 0 and the click goes to row 0 + 1 = 1.
                            If MatRow = Mat1.VisualRowCount Then
                                MatRow = 0
                            End If
                        End If
                        If Mat1.GetCellFocus.ColumnIndex = 6 Then
                            Mat1.Columns.Item("Data").Cells.Item(MatRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 7 Then
                            Mat1.Columns.Item("Result").Cells.Item(MatRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 8 Then
                            Mat1.Columns.Item("Remark").Cells.Item(MatRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        Else

                            Mat1.Columns.Item("Data").Cells.Item(MatRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "37" And Not pVal.BeforeAction Then
                    '←
                    Try
                        Try
                            MatRow = Mat1.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If Mat1.VisualRowCount > 0 Then
                                Mat1.Columns.Item("Data").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(MatRow) Then
                            MatRow = 0
                        Else
                            If MatRow > Mat1.VisualRowCount Then
                                MatRow = 0
                            End If
                        End If
                        If Mat1.GetCellFocus.ColumnIndex = 6 Then

                            BubbleEvent = False
                            Exit Sub
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 7 Then
                            Mat1.Columns.Item("Data").Cells.Item(MatRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 8 Then
                            Mat1.Columns.Item("Result").Cells.Item(MatRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "38" And Not pVal.BeforeAction Then
                    '↑
                    Try
                        Try
                            MatRow = Mat1.GetCellFocus.rowIndex
                        Catch ex As Exception
                            If Mat1.VisualRowCount > 0 Then
                                Mat1.Columns.Item("Data").Cells.Item(Mat1.VisualRowCount).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(MatRow) Then
                            MatRow = 0
                        Else
                            ' Wraps from the top to the bottom: with 5 rows, row 1 becomes 6 and
                            ' the click goes to row 6 - 1 = 5.
                            If MatRow = 1 Then
                                MatRow = Mat1.VisualRowCount + 1
                            End If
                        End If
                        If Mat1.GetCellFocus.ColumnIndex = 6 Then
                            Mat1.Columns.Item("Data").Cells.Item(MatRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 7 Then
                            Mat1.Columns.Item("Result").Cells.Item(MatRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 8 Then
                            Mat1.Columns.Item("Remark").Cells.Item(MatRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        Else
                            Mat1.Columns.Item("Data").Cells.Item(MatRow - 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf pVal.CharPressed = "39" And Not pVal.BeforeAction Then
                    '→
                    Try
                        Try
                            MatRow = Mat1.GetCellFocus.rowIndex

                        Catch ex As Exception
                            If Mat1.VisualRowCount > 0 Then
                                Mat1.Columns.Item("Remark").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End Try
                        If IsDBNull(MatRow) Then
                            MatRow = 0
                        Else
                            If MatRow > Mat1.VisualRowCount Then
                                MatRow = 0
                            End If
                        End If
                        If Mat1.GetCellFocus.ColumnIndex = 6 Then
                            Mat1.Columns.Item("Result").Cells.Item(MatRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 7 Then
                            Mat1.Columns.Item("Remark").Cells.Item(MatRow).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        ElseIf Mat1.GetCellFocus.ColumnIndex = 8 Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf (pVal.CharPressed = "37" Or pVal.CharPressed = "39") And pVal.BeforeAction Then
                    Try
                        If (pVal.CharPressed = "37" And Mat1.GetCellFocus.ColumnIndex = 6) Or (pVal.CharPressed = "39" And Mat1.GetCellFocus.ColumnIndex = 8) Then
                            BubbleEvent = False
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Any error from the branches above is shown as a red status-bar message with the full
            ' exception text.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_ONIR1", "Mat1", oForm, "DetePro", "")
        End If
    End Sub

    ''' <summary>
    ''' Uses the active form's DocNum as the layout key, so printing is tied to the document number.
    ''' The report type is set to "A001" in Set_FormData.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub

    ''' <summary>
    ''' Acts before the menu's own action. It builds the form from the embedded XML resource named
    ''' by docFormXml, sets modes by user rights, fills defaults and only then shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim objForm As SAPbouiCOM.Form
            objForm = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "")
            ' Superusers keep whatever modes the form XML defines. Other users get every mode only
            ' when their RL_PCIR right is "F"; otherwise the form opens in OK mode limited to view
            ' and find.
            If Not PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                If PublicClass.PublicFun.Get_FormRight("RL_PCIR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    objForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    objForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    objForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    objForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
            End If
            Set_FormData(objForm)
            objForm.Visible = True
        End If
    End Sub
#Region "表单数据设置"
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim tDate As String, tUser As String
        tDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        tUser = GlobalObject.SboApplication.Company.UserName
        oForm.Freeze(True)
        oForm.ReportType = "A001"
        PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, tDate, "@SJ_ONIR", "WL_XL") ''打印日期
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, tUser, "@SJ_ONIR", "WL_XL") ''制单人
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_ONIR1", "Mat1", oForm)
        oForm.Freeze(False)
    End Sub

#End Region
End Class
End Namespace
