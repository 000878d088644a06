' Handles UI events for a receipt inspection document in SAP Business One, with header table
' @SJ_MMSOICK and line table @SJ_MMSOICK1 shown in matrix "Mat". Choose-from-list picks fill line
' and customer fields, and the GoodQty and FaiQty cells keep each other equal to CheckQty minus
' the other. Before an add, the matrix is checked and a batch of SQL updates to other tables is
' built into OnlyStr. That batch runs only in the after-action item-pressed event, once the add
' has succeeded. Menu, form-creation and data events toggle the Add/Find menus, apply user rights
' and stamp the document date and user through Set_FormData.
Imports System.Reflection
Imports System.Xml
Imports PublicClass.PublicFun
Imports SAPbouiCOM
Namespace MMS
Public Class MPS_OICK
    Inherits BaseForm

    Public Shared sProCode As String

    ''' <summary>
    ''' SQL batch built in the before-action click on "1" and executed in the after-success
    ''' ITEM_PRESSED branch, so it carries state between the two events of one add.
    ''' </summary>
    Dim OnlyStr As String = ""
    ''' <summary>
    ''' UID of the last clicked item; the FORM_CLOSE branch skips its confirmation only when this is
    ''' "2".
    ''' </summary>
    Dim spValItemUID As String = ""

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim Form As SAPbouiCOM.Form

        Form = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' While a selection form opened from this one is registered in Form_ModuleHas, every event
        ' here is cancelled and focus moves to that child form.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim MyMat As SAPbouiCOM.Matrix = Form.Items.Item("Mat").Specific

                    If pVal.BeforeAction Then
                    Else
                        ' After a pick in the DetePro column, the chosen record's fields are
                        ' copied into the same matrix row.
                        If pVal.ItemUID = "Mat" And pVal.ColUID = "DetePro" Then

                            ' Each assignment has its own empty Try, so a missing column or field
                            ' leaves that cell unchanged without stopping the rest of the row.
                            Try : MyMat.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "Code", 0) : Catch ex As Exception : End Try

                            Try : MyMat.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "Name", 0) : Catch ex As Exception : End Try

                            ' DeteType is a combo, so the value is selected by matching its stored
                            ' value rather than written as text.
                            Try : MyMat.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.Select(Get_CHOOSE_FROM_LIST_Value(Form, pVal, "U_DeteType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue) : Catch ex As Exception : End Try

                            Try : MyMat.Columns.Item("DeteTool").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "U_DeteTool", 0) : Catch ex As Exception : End Try

                            Try : MyMat.Columns.Item("PassCaps").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "U_PassCaps", 0) : Catch ex As Exception : End Try

                            Try : MyMat.Columns.Item("PassLow").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "U_PassLow", 0) : Catch ex As Exception : End Try

                            Try : MyMat.Columns.Item("DeteLevl").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "U_DeteLevl", 0) : Catch ex As Exception : End Try

                            ' The detection date is taken from the database connection, not from
                            ' the chosen record.
                            Try : MyMat.Columns.Item("DeteDate").Cells.Item(pVal.Row).Specific.string = Get_NowDate(GlobalObject.Connection) : Catch ex As Exception : End Try

                        ElseIf pVal.ItemUID = "CardCode" Then
                            Try : Form.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "CardCode", 0) : Catch ex As Exception : End Try

                            Try : Form.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(Form, pVal, "CardName", 0) : Catch ex As Exception : End Try

                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    Form = GlobalObject.SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And Form.Visible = True Then
                        ' RECT is stretched to frame the matrix, e.g. RECT.Left 10, Mat.Left 20
                        ' and Mat.Width 500 give a width of 20-10+500+5 = 515.
                        Form.Items.Item("RECT").Width = Form.Items.Item("Mat").Left - Form.Items.Item("RECT").Left + Form.Items.Item("Mat").Width + 5
                        Form.Items.Item("RECT").Height = Form.Items.Item("Mat").Top - Form.Items.Item("RECT").Top + Form.Items.Item("Mat").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Recorded for every click, before or after action, so the close handler can
                    ' tell whether the cancel button started the close.
                    spValItemUID = pVal.ItemUID
                    If pVal.ItemUID = "CopyFrom" And pVal.BeforeAction = False Then
                        Dim sCardCode As String

                        ' Copying lines is allowed only in add mode, and a customer code must be
                        ' chosen first.
                        If Form.Mode <> BoFormMode.fm_ADD_MODE Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        End If

                        If Trim(Form.Items.Item("CardCode").Specific.String) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("请选择客户编码！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        sCardCode = Trim(Form.Items.Item("CardCode").Specific.string)

                        ' Opens the selection form from an embedded XML resource.
                        Form = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, _
                            Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工序委外收货检验_选择.xml"), _
                            GlobalObject.FormCount, _
                            MMS_INIT.sTitleKeyName)

                        ' Both maps are filled so this form can find its child and the child can
                        ' find its parent; the guard at the top of ItemEvent relies on the first
                        ' map.
                        GlobalObject.Form_ModuleHas.Add(pVal.FormUID, Form.UniqueID)
                        GlobalObject.Module_FormModuleHas.Add(Form.UniqueID, pVal.FormUID)

                        ' Passes the customer code to the selection form through its user data
                        ' source.
                        Form.DataSources.UserDataSources.Item("CardCode").Value = sCardCode
                    ElseIf pVal.ItemUID = "1" Then
                        Dim DBDS As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item("@SJ_MMSOICK")

                        Dim MyMat As SAPbouiCOM.Matrix = Form.Items.Item("Mat").Specific

                        Dim OURE_SQL As String = ""
                        Dim SJAWDSPH_SQL As String = ""
                        Dim WHEREDOCENTRY As String = "("

                        Dim OutReLineId As New Hashtable

                        If pVal.BeforeAction = True Then
                            ' Cleared on every before-action click of "1", so a stale batch from
                            ' an earlier add never runs again.
                            OnlyStr = ""
                            If Form.Mode = BoFormMode.fm_ADD_MODE Then

                                ' Removes matrix rows judged invalid on the U_OutReDoc column
                                ' before the checks below.
                                PublicClass.PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSOICK1", Form, "U_OutReDoc", "", "", "")

                                ' A single row with no receipt document means the document has no
                                ' real lines, so the add is refused.
                                If MyMat.VisualRowCount = 1 Then
                                    If MyMat.Columns.Item("OutReDoc").Cells.Item(1).Specific.string = "" Then
                                        GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                                For i As Integer = 1 To MyMat.VisualRowCount Step 1
                                    If Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) <> "" Then
                                        ' The key is receipt document and line joined by "*", e.g.
                                        ' "12*3"; its value is the row's VisOrder, used to name
                                        ' the first row in the duplicate message.
                                        If Not OutReLineId.ContainsKey(Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(MyMat.Columns.Item("OutReLine").Cells.Item(i).Specific.string)) Then
                                            OutReLineId.Add(Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(MyMat.Columns.Item("OutReLine").Cells.Item(i).Specific.string), Trim(MyMat.Columns.Item("VisOrder").Cells.Item(i).Specific.string))
                                            WHEREDOCENTRY &= "'" & Replace(Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string), "'", "''") & "',"
                                        Else
                                            ' Reports both the earlier row and the current row
                                            ' that point at the same receipt line.
                                            GlobalObject.SboApplication.SetStatusBarMessage("行号-【" & OutReLineId(Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string) & "*" & Trim(MyMat.Columns.Item("OutReLine").Cells.Item(i).Specific.string)) & "】与【" & Trim(MyMat.Columns.Item("VisOrder").Cells.Item(i).Specific.string) & "】所录入的收货单行数据重复，请检查!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' For example CheckQty 10 with GoodQty 7 and FaiQty 2
                                        ' gives 9, which is not 10, so the add is cancelled.
                                        If CDbl(MyMat.Columns.Item("GoodQty").Cells.Item(i).Specific.string) + CDbl(MyMat.Columns.Item("FaiQty").Cells.Item(i).Specific.string) <> CDbl(MyMat.Columns.Item("CheckQty").Cells.Item(i).Specific.string) Then
                                            GlobalObject.SboApplication.SetStatusBarMessage("委外单行-【" & Trim(MyMat.Columns.Item("OutReLine").Cells.Item(i).Specific.string) & "】合格数量+不合格数量与检验数量不相等！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                        ' Adds this row's inspected quantity (good plus failed)
                                        ' and good quantity to the matching receipt line, keyed by
                                        ' DocEntry and LineId.
                                        OURE_SQL &= " UpDate [@SJ_MMSOURE1] SET U_HCkQty = ISNULL(U_HCkQty,0) + " & CStr(CDbl(MyMat.Columns.Item("GoodQty").Cells.Item(i).Specific.string) + CDbl(MyMat.Columns.Item("FaiQty").Cells.Item(i).Specific.string)) _
                                            & ",U_GoodQty = ISNULL(U_GoodQty,0) + " & CStr(CDbl(MyMat.Columns.Item("GoodQty").Cells.Item(i).Specific.string)) & " WHERE DocEntry = '" & Replace(Trim(MyMat.Columns.Item("OutReDoc").Cells.Item(i).Specific.string), "'", "''") & "' And LineId = '" & Replace(Trim(MyMat.Columns.Item("OutReLine").Cells.Item(i).Specific.string), "'", "''") & "'"

                                        ' Adds the checked, qualified and failed quantities to the
                                        ' record whose DocEntry is the row's SGDoc value.
                                        SJAWDSPH_SQL &= " UpDate [@SJ_MMSDSPH] SET  U_CheckQty = ISNULL(U_CheckQty,0) + " & CStr(CDbl(MyMat.Columns.Item("CheckQty").Cells.Item(i).Specific.string)) _
                                            & ",U_QuaQty = ISNULL(U_QuaQty,0) + " & CStr(CDbl(MyMat.Columns.Item("GoodQty").Cells.Item(i).Specific.string)) & ",U_FaiQty = ISNULL(U_FaiQty,0) + " & CStr(CDbl(MyMat.Columns.Item("FaiQty").Cells.Item(i).Specific.string)) & " WHERE DocEntry = '" & Replace(Trim(MyMat.Columns.Item("SGDoc").Cells.Item(i).Specific.string), "'", "''") & "' "

                                    End If

                                Next
                                ' The trailing '0' closes the list and keeps it valid when no row
                                ' qualified, e.g. documents 12 and 15 give ('12','15','0').
                                WHEREDOCENTRY &= "'0')"
                                OURE_SQL &= " UpDate [@SJ_MMSOURE] SET U_Status = 'Y' WHERE DocEntry in " & WHEREDOCENTRY & " "

                                ' Line updates come first, then the status update for the receipt
                                ' headers, then the SGDoc updates.
                                OnlyStr = OURE_SQL & "" & SJAWDSPH_SQL

                            ElseIf Form.Mode = BoFormMode.fm_UPDATE_MODE And Trim(DBDS.GetValue("U_Status", 0)) = "Y" Then
                                ' Reached in update mode when the header status is already "Y";
                                ' such documents cannot be changed.
                                GlobalObject.SboApplication.SetStatusBarMessage("已生成【采购收货】，不允许修改数据！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If

                        End If

                    End If

                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

                    Dim DBDS1 As SAPbouiCOM.DBDataSource = Form.DataSources.DBDataSources.Item("@SJ_MMSOICK1")
                    Dim MyMat As SAPbouiCOM.Matrix = Form.Items.Item("Mat").Specific
                    If pVal.ItemUID = "OutType" And pVal.BeforeAction = False Then
                        Try
                            Form.Freeze(True)
                            ' Changing OutType empties all lines, and reloading the matrix shows
                            ' the now empty data source.
                            DBDS1.Clear()
                            MyMat.LoadFromDataSource()
                        Catch ex As Exception

                        Finally
                            Form.Freeze(False)
                        End Try


                    End If


                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If pVal.ItemUID = "Mat" Then
                        Dim MyMat As SAPbouiCOM.Matrix = Form.Items.Item("Mat").Specific

                        If pVal.ColUID = "GoodQty" Then
                            If pVal.ItemChanged = True Then
                                Try

                                    Form.Freeze(True)
                                    ' For example CheckQty 10 and a new GoodQty 7 set FaiQty to 3;
                                    ' non-numeric input raises inside the Try and is ignored.
                                    MyMat.Columns.Item("FaiQty").Cells.Item(pVal.Row).Specific.string = CDbl(MyMat.Columns.Item("CheckQty").Cells.Item(pVal.Row).Specific.string) - CDbl(MyMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string)
                                Catch ex As Exception

                                Finally
                                    Form.Freeze(False)
                                End Try
                            End If
                        ElseIf pVal.ColUID = "FaiQty" Then
                            If pVal.ItemChanged = True Then
                                Try
                                    Form.Freeze(True)
                                    ' Mirror of the GoodQty case: CheckQty 10 and FaiQty 4 set
                                    ' GoodQty to 6.
                                    MyMat.Columns.Item("GoodQty").Cells.Item(pVal.Row).Specific.string = CDbl(MyMat.Columns.Item("CheckQty").Cells.Item(pVal.Row).Specific.string) - CDbl(MyMat.Columns.Item("FaiQty").Cells.Item(pVal.Row).Specific.string)
                                Catch ex As Exception

                                Finally
                                    Form.Freeze(False)
                                End Try
                            End If
                        End If


                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                    ' The batch runs only after the add has succeeded, so a rejected add never
                    ' changes the totals; errors here are shown in the status bar.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And Form.Mode = BoFormMode.fm_ADD_MODE Then
                        Try
                            ' OnlyStr is empty when the before-action step built nothing.
                            If OnlyStr <> "" Then
                                PublicClass.PublicFun.RecordSet(OnlyStr, GlobalObject.Connection, "")
                            End If

                            ' Stamps the date and user again so the next document entered in add
                            ' mode starts with current values.
                            Set_FormData(Form)
                        Catch ex As Exception
                            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        End Try
                    End If


                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' A close not started from button "2" is cancelled and replaced by a
                    ' confirmation prompt.
                    If spValItemUID <> "2" And pVal.BeforeAction = True Then
                        BubbleEvent = False
                        Try
                            Form.Visible = True
                            If GlobalObject.SboApplication.MessageBox("是否关闭当前窗体?", 1, "是", "取消") = 1 Then
                                Form.Visible = False
                                ' Closing through button "2" makes the et_CLICK branch record "2",
                                ' so a close raised by that click passes the check above.
                                Form.Items.Item("2").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                spValItemUID = ""
                            End If
                        Catch ex As Exception

                        End Try

                    End If

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' Errors in a before-action event cancel the action; after-action errors are only
            ' shown.
            If pVal.BeforeAction = True Then BubbleEvent = False
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim Form As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm

        ' After the Add menu, Add is disabled, Find enabled and the default header values set.
        If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            Try
                Form.Freeze(True)
                Form.EnableMenu("1282", False)
                Form.EnableMenu("1281", True)
                Set_FormData(Form)
            Catch ex As Exception

            Finally
                Form.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1281" Then
            ' Runs both before and after the Find menu action; it swaps the two menus' enabled
            ' state back.
            Try
                Form.Freeze(True)
                Form.EnableMenu("1282", True)
                Form.EnableMenu("1281", False)

            Catch ex As Exception

            Finally
                Form.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            ' The record-navigation menus enable both Add and Find and stamp the header values
            ' again.
            Try
                Form.Freeze(True)
                Form.EnableMenu("1282", True)

                Form.EnableMenu("1281", True)
                Set_FormData(Form)
            Catch ex As Exception

            Finally
                Form.Freeze(False)
            End Try
        End If

    End Sub

    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim Form As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        ' The printed layout is keyed by the document number shown on the form.
        BOInfo.LayoutKey = Form.Items.Item("DocNum").Specific.string
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)
        Dim Form As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then

            ' The form is built before the menu action proceeds, from the XML resource named by
            ' docFormXml.
            Form = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", MMS_INIT.sTitleKeyName)

            ' Superusers keep the form's default modes; other users get all modes only with right
            ' "F", otherwise OK mode with SupportedModes set to 4 + 4.
            If Not Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                If Get_FormRight(Form.TypeEx, GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    Form.SupportedModes = BoAutoFormMode.afm_All
                Else
                    Form.Mode = BoFormMode.fm_OK_MODE
                    Form.SupportedModes = 4 + 4
                End If
            Else

            End If
            ' Default date and user are written before the form is shown.
            Set_FormData(Form)

            Form.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        ' The date comes from the database connection rather than the client clock.
        Dim sNowDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim sUserName As String = GlobalObject.SboApplication.Company.UserName

        oForm.Freeze(True)
        ' Ties the form to report type "A017" for printing.
        oForm.ReportType = "A017"

        ' Writes the date and user into the header data source fields U_DocDate and U_DocUser.
        Set_ItemValue_DBS("U_DocDate", oForm, sNowDate, "@SJ_MMSOICK", "WL_XL")
        Set_ItemValue_DBS("U_DocUser", oForm, sUserName, "@SJ_MMSOICK", "WL_XL")
        oForm.Freeze(False)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim Form As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim MyMat As SAPbouiCOM.Matrix = Form.Items.Item("Mat").Specific

            ' After a load into OK mode, any status other than "P" locks the matrix and both
            ' quantity columns; this handler does not unlock them again.
            If Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                If Trim(Form.Items.Item("Status").Specific.selected.value) <> "P" Then
                    Form.Items.Item("Mat").Enabled = False

                    MyMat.Columns.Item("GoodQty").Editable = False
                    MyMat.Columns.Item("FaiQty").Editable = False

                End If
            End If

        End If
    End Sub


End Class
End Namespace
