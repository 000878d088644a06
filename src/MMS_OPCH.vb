' Runs a supplier reconciliation form whose header is kept in @SJ_OPCH and whose lines are kept in
' @SJ_OPCH1. ItemEvent handles clicks, cell edits and choose-from-list picks. MenuEvent and
' MenuEvent_FormCreate prepare blank documents, and FormDataEvent locks or unlocks the form once a
' record is loaded. Approval sets the header status to R and adds each ticked line's pay amount
' onto the matching PDN1 or RPD1 line; cancelling sets C and posts nothing. The Copy button opens
' a chooser form and records the parent/chooser pair in Form_ModuleHas and Module_FormModuleHas,
' which blocks events on the parent while the chooser is open.
Imports SAPbouiCOM
Imports System.Reflection
Imports System.Xml
Imports PublicClass

Namespace MMS
''' <summary>
''' Each handler works on the form named by the event's FormUID or on the active form. Bulk UI
''' changes are wrapped in Freeze(True)/Freeze(False) so the form repaints once.
''' </summary>
Public Class MMS_OPCH
    Inherits BaseForm
    ''' <summary>
    ''' Dispatches on event type and BeforeAction. Any exception is caught at the bottom and shown
    ''' in the status bar, so a failing step never reaches the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim otemp_forms As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)

        ' A form with an open chooser has its event cancelled and the chooser brought to the
        ' front. Execution still continues into the Select Case below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If

        Try
            Dim strSQL As String

            Select Case pVal.EventType

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If Not pVal.BeforeAction Then
                        ' Recomputes the footer totals only after a PayTotal cell has actually
                        ' changed and the validation has passed.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "PayTotal" And pVal.ItemChanged Then
                            Dim otemp_Matrix As Matrix = otemp_forms.Items.Item("Mat1").Specific
                            ' The Finally unfreezes the form even when a cell holds text that
                            ' cannot convert to Double.
                            otemp_forms.Freeze(True)
                            Try
                            Dim dbTotal As Double = 0, dbPayTotal As Double = 0
                            For k As Integer = 1 To otemp_Matrix.RowCount
                                ' Only ticked rows count. With row 1 ticked (PayTotal 30, Total
                                ' 50) and row 2 unticked (PayTotal 20, Total 40), PaySum becomes
                                ' 30 and TotalSum becomes 50.
                                If otemp_Matrix.Columns.Item("Select").Cells.Item(k).Specific.Checked = True Then
                                    ' PaySum gets the sum of the PayTotal column and TotalSum the
                                    ' sum of the Total column. Cell text is converted to Double
                                    ' implicitly.
                                    dbPayTotal = dbPayTotal + otemp_Matrix.Columns.Item("PayTotal").Cells.Item(k).Specific.string
                                    dbTotal = dbTotal + otemp_Matrix.Columns.Item("Total").Cells.Item(k).Specific.string
                                End If
                            Next
                            ' The Double totals are converted implicitly back to text for the edit
                            ' fields.
                            otemp_forms.Items.Item("PaySum").Specific.string = dbPayTotal
                            otemp_forms.Items.Item("TotalSum").Specific.string = dbTotal
                            Finally
                                otemp_forms.Freeze(False)
                            End Try
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        ' Runs before the standard save button acts, and only in add or update
                        ' mode, so the save can still be vetoed.
                        If pVal.ItemUID = "1" And (otemp_forms.Mode = BoFormMode.fm_ADD_MODE Or otemp_forms.Mode = BoFormMode.fm_UPDATE_MODE) Then
                            otemp_forms.Freeze(True)
                            ' Called with the line table, the matrix and U_ItemCode before the
                            ' emptiness check below.
                            Menu_Del_MatErrRow("Mat1", "@SJ_OPCH1", otemp_forms, "U_ItemCode", "", "", "")
                            Dim otemp_Matrix As Matrix = otemp_forms.Items.Item("Mat1").Specific
                            ' A matrix left with a single row that has a blank ItemCode counts as
                            ' an empty document; setting BubbleEvent to False stops the save.
                            If otemp_Matrix.VisualRowCount = 1 And otemp_Matrix.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                otemp_forms.Freeze(False)
                                Exit Sub
                            End If
                            otemp_forms.Freeze(False)
                        End If
                    Else
                        ' Copy needs a supplier code, because the chooser form is opened already
                        ' filtered to that supplier.
                        If pVal.ItemUID = "Copy" Then
                            If otemp_forms.Items.Item("CardCode").Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("先选择供应商代码!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                ' sCardCode holds the code so it can be written into the chooser
                                ' form, which replaces otemp_forms from here on.
                                sCardCode = otemp_forms.Items.Item("CardCode").Specific.string
                                otemp_forms = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.采购对账_选择.xml"), FormCount, "")
                                ' Both directions are recorded: parent to chooser, which the check
                                ' at the top uses, and chooser to parent.
                                Form_ModuleHas.Add(pVal.FormUID, otemp_forms.UniqueID)
                                Module_FormModuleHas.Add(otemp_forms.UniqueID, pVal.FormUID)

                                otemp_forms.Items.Item("CardCode").Specific.String = sCardCode

                            End If

                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "Select" Then
                            ' Repeats the PayTotal validation's summing, triggered when a Select
                            ' tick changes which rows count.
                            Dim otemp_Matrix As Matrix = otemp_forms.Items.Item("Mat1").Specific
                            otemp_forms.Freeze(True)
                            Dim dbTotal As Double = 0, dbPayTotal As Double = 0
                            For k As Integer = 1 To otemp_Matrix.RowCount
                                If otemp_Matrix.Columns.Item("Select").Cells.Item(k).Specific.Checked = True Then
                                    dbPayTotal = dbPayTotal + otemp_Matrix.Columns.Item("PayTotal").Cells.Item(k).Specific.string
                                    dbTotal = dbTotal + otemp_Matrix.Columns.Item("Total").Cells.Item(k).Specific.string
                                End If
                            Next
                            otemp_forms.Items.Item("PaySum").Specific.string = dbPayTotal
                            otemp_forms.Items.Item("TotalSum").Specific.string = dbTotal
                            otemp_forms.Freeze(False)
                        ElseIf pVal.ItemUID = "Create" Then
                        ElseIf pVal.ItemUID = "App" Then
                            ' Approval runs only on a saved, unmodified document (OK mode).
                            If otemp_forms.Mode <> BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            Else
                                Dim odbdsHeader As SAPbouiCOM.DBDataSource = otemp_forms.DataSources.DBDataSources.Item("@SJ_OPCH")
                                ' R (approved) and C (cancelled) are final; either blocks a second
                                ' approval, so amounts are never posted twice by this path.
                                If Trim(odbdsHeader.GetValue("U_Status", 0)) = "R" Then
                                    SboApplication.SetStatusBarMessage("对账单已批准,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                ElseIf Trim(odbdsHeader.GetValue("U_Status", 0)) = "C" Then
                                    SboApplication.SetStatusBarMessage("对账单已取消,无法执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                Else
                                    otemp_forms.Freeze(True)
                                    ' This changes only the form's data source, so the database
                                    ' header still holds P, and the statements below, which filter
                                    ' on U_Status = 'P', still find it.
                                    Call Set_ItemValue_DBS("U_Status", otemp_forms, "R", "@SJ_OPCH", "WL_XL")
                                    ' Each ticked line is keyed as document*line and matched to
                                    ' PDN1 on DocEntry*LineNum. A line with U_SBODoc 15, U_SBOLine
                                    ' 2 and PayTotal 100 updates PDN1 DocEntry 15, LineNum 2,
                                    ' giving Isnull(NULL,0) + 100 = 100.
                                    strSQL = "	update [PDN1] set U_PayTotal =Isnull(U_PayTotal,0) + t2.PayTotal  " & vbLf
                                    strSQL = strSQL & "	from [PDN1] t1   " & vbLf
                                    strSQL = strSQL & "		Right join (select cast(t2.U_SBODoc  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_PayTotal  PayTotal " & vbLf
                                    strSQL = strSQL & "					from [@SJ_OPCH] t1 left join [@SJ_OPCH1]  t2 on t1.DocEntry = t2.DocEntry  " & vbLf
                                    ' Single quotes in DocNum are doubled so the value stays
                                    ' inside the SQL string literal.
                                    strSQL = strSQL & "					where t1.DocNum = '" & Replace(CStr(otemp_forms.Items.Item("DocNum").Specific.string), "'", "''") & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & vbLf
                                    strSQL = strSQL & "					) t2   " & vbLf
                                    strSQL = strSQL & "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & vbLf
                                    ' The second statement posts to RPD1 the same way, but keys on
                                    ' U_THDoc together with the same U_SBOLine.
                                    strSQL = strSQL & "	update [RPD1] set U_PayTotal =Isnull(U_PayTotal,0) + t2.PayTotal  " & vbLf
                                    strSQL = strSQL & "	from [RPD1] t1   " & vbLf
                                    strSQL = strSQL & "		Right join (select cast(t2.U_THDoc  as nvarchar(10)) + '*' + CAST(t2.U_SBOLine  as nvarchar(10)) Doc, t2.U_PayTotal  PayTotal " & vbLf
                                    strSQL = strSQL & "					from [@SJ_OPCH] t1 left join [@SJ_OPCH1]  t2 on t1.DocEntry = t2.DocEntry  " & vbLf
                                    strSQL = strSQL & "					where t1.DocNum = '" & Replace(CStr(otemp_forms.Items.Item("DocNum").Specific.string), "'", "''") & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & vbLf
                                    strSQL = strSQL & "					) t2   " & vbLf
                                    strSQL = strSQL & "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & vbLf
                                    ' Both UPDATE statements go to the database as one batch
                                    ' through Get_DataRow.
                                    Call Get_DataRow(strSQL, Connection, "")

                                    otemp_forms.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ' Forcing update mode and then clicking the save button writes
                                    ' the R status already placed in the data source.
                                    otemp_forms.Mode = BoFormMode.fm_UPDATE_MODE
                                    otemp_forms.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    ' The approved document is locked, and its action buttons are
                                    ' hidden so it cannot be copied, approved or cancelled again.
                                    otemp_forms.Items.Item("CardCode").Enabled = False
                                    otemp_forms.Items.Item("CardName").Enabled = False
                                    otemp_forms.Items.Item("Mat1").Enabled = False
                                    otemp_forms.Items.Item("App").Visible = False
                                    otemp_forms.Items.Item("Cancel").Visible = False
                                    otemp_forms.Items.Item("Copy").Visible = False

                                    ' Sets R directly in the database as well, keyed on DocNum.
                                    strSQL = " update [@SJ_OPCH] set U_Status = 'R' where DocNum = '" & Replace(CStr(otemp_forms.Items.Item("DocNum").Specific.string), "'", "''") & "'" & vbLf
                                    Call Get_DataRow(strSQL, Connection, "")
                                    SboApplication.ActivateMenuItem("1304")
                                    otemp_forms.Freeze(False)
                                    SboApplication.MessageBox("对账完毕!", 1, "确认")
                                End If
                            End If
                        ElseIf pVal.ItemUID = "Cancel" Then
                            ' Cancelling marks the header C and saves it through the same save
                            ' sequence as approval, but adds nothing to PDN1 or RPD1.
                            otemp_forms.Freeze(True)
                            Call Set_ItemValue_DBS("U_Status", otemp_forms, "C", "@SJ_OPCH", "WL_XL")
                            otemp_forms.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            otemp_forms.Mode = BoFormMode.fm_UPDATE_MODE
                            otemp_forms.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            otemp_forms.Items.Item("CardCode").Enabled = False
                            otemp_forms.Items.Item("CardName").Enabled = False
                            otemp_forms.Items.Item("Mat1").Enabled = False
                            otemp_forms.Items.Item("App").Visible = False
                            otemp_forms.Items.Item("Cancel").Visible = False
                            otemp_forms.Items.Item("Copy").Visible = False
                            otemp_forms.Freeze(False)
                        End If
                    End If


                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "CardCode" Then
                            Try
                                ' A failed pick is ignored, and CardName is then looked up from
                                ' whatever CardCode holds at that point.
                                otemp_forms.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(otemp_forms, pVal, "CardCode", 0)
                            Catch ex As Exception
                            End Try
                            otemp_forms.Items.Item("CardName").Specific.string = Get_CardName(otemp_forms.Items.Item("CardCode").Specific.string, Connection)
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "ItemCode" Then
                            Dim otemp_Matrix As Matrix = otemp_forms.Items.Item("Mat1").Specific
                            Try
                                ' ItemCode and ItemName are filled in separate Try blocks, so a
                                ' failure on one leaves the other value in place.
                                otemp_Matrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(otemp_forms, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                otemp_Matrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(otemp_forms, pVal, "ItemName", 0)
                            Catch ex As Exception
                            End Try
                        End If

                    End If


            End Select
        Catch ex As Exception
            ' The full exception text, stack included, goes to the status bar as an error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles two menu IDs, and acts only after the menu action has run.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim otemp_forms As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

        Try
            ' After the menu action, the form is reset to defaults and unlocked, Copy is shown and
            ' App stays hidden.
            If pVal.MenuUID = "1282" And Not pVal.BeforeAction Then

                otemp_forms.Freeze(True)
                Set_FormData(otemp_forms)
                App_ItemStatus(True, otemp_forms)
                ' Copy is made visible only here; FormDataEvent hides it again for every loaded
                ' record.
                otemp_forms.Items.Item("Copy").Visible = True
                otemp_forms.Items.Item("App").Visible = False
                otemp_forms.Freeze(False)
            ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
                otemp_forms = SboApplication.Forms.ActiveForm
                ' Adds a row to Mat1 bound to @SJ_OPCH1, passing ItemCode as the key column.
                Menu_Add_MatrixRow("@SJ_OPCH1", "Mat1", otemp_forms, "ItemCode", "")
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form from the embedded XML resource named by docFormXml, applies the user's
    ''' rights, fills defaults and then shows the form.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim otemp_forms As SAPbouiCOM.Form
        Dim otempxmlDoc As New XmlDocument
        If pVal.BeforeAction Then
            otemp_forms = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers keep the modes defined in the form XML. Other users get every mode only
            ' when their right for MMS_OPCH is F; otherwise they get a view-only form in OK mode.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("MMS_OPCH", SboApplication.Company.UserName, Connection) = "F" Then
                    otemp_forms.SupportedModes = BoAutoFormMode.afm_All
                Else
                    otemp_forms.Mode = BoFormMode.fm_OK_MODE
                    otemp_forms.SupportedModes = BoAutoFormMode.afm_View
                End If
            End If
            ' Defaults are filled before the form becomes visible, so the user never sees a
            ' half-filled form.
            Set_FormData(otemp_forms)
            otemp_forms.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Resets a document to its starting state: today's date and the current user in the header,
    ''' Mat1 reset through Menu_Add_MatrixRest, and App hidden.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)

        ' The date comes from Get_NowDate over Connection, not from the client clock.
        Dim sDocDate As String = Get_NowDate(Connection)
        Dim sUser As String = SboApplication.Company.UserName
        Dim otemp_Matrix As Matrix = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        Call Set_ItemValue_DBS("U_DocDate", oForm, sDocDate, "@SJ_OPCH", "WL_XL")
        Call Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_OPCH", "WL_XL")
        Call Menu_Add_MatrixRest("@SJ_OPCH1", "Mat1", oForm)
        ' App stays hidden on unsaved documents, because approval needs a saved record;
        ' FormDataEvent shows it once a record loads.
        oForm.Items.Item("App").Visible = False

        otemp_Matrix.AutoResizeColumns()

        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Runs after a record is loaded or saved and sets editability from the Status combo.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        If BusinessObjectInfo.BeforeAction = False Then
            Dim oTemp_Forms As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)

            ' For R or C, the form is locked and all three buttons are hidden. For any other
            ' status, the form is editable, App and Cancel are shown and Copy is hidden.
            If oTemp_Forms.Items.Item("Status").Specific.selected.value = "R" Or oTemp_Forms.Items.Item("Status").Specific.selected.value = "C" Then
                App_ItemStatus(False, oTemp_Forms)
                oTemp_Forms.Items.Item("App").Visible = False
                oTemp_Forms.Items.Item("Cancel").Visible = False
                oTemp_Forms.Items.Item("Copy").Visible = False
            Else
                App_ItemStatus(True, oTemp_Forms)
                oTemp_Forms.Items.Item("App").Visible = True
                oTemp_Forms.Items.Item("Cancel").Visible = True
                oTemp_Forms.Items.Item("Copy").Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the supplier fields and the line matrix together, inside its own freeze.
    ''' </summary>
    Private Sub App_ItemStatus(bBoolean As Boolean, oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
