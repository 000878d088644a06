' Drives an SAP Business One user form whose header lives in @SJ_SFXD and whose lines live in
' @SJ_SFXD1 (matrix Mat1) and @SJ_SFXD2 (matrix Mat2), reacting to item, menu, form-data and
' layout events. MenuEvent_FormCreate builds the form from an embedded XML resource and, by user
' rights, either opens it fully editable with defaults from Set_FormData or locks it to view mode.
' ItemEvent fills fields and matrix cells from choose-from-list picks using OITM lookups, switches
' tab panes, grows Mat1, refuses to save an empty Mat2, and on the App button writes U_Status =
' 'N' straight to the table before refreshing. FormDataEvent reads U_Status after each data event
' to show or lock controls.
Imports System
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml
Imports System.Reflection
Imports PublicClass.PublicFun
Namespace RENVATEC
Public Class SJ_SFXD
    Inherits BaseForm
    ''' <summary>
    ''' Overwritten with the UID of the clicked item on every click event, in both the before and
    ''' after phases.
    ''' </summary>
    Private spValItemUID As String = ""

    ''' <summary>
    ''' Supplies the layout key for printing: the trimmed DocNum of the active form, used with the
    ''' report type set in MenuEvent_FormCreate.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = Trim(oForm.Items.Item("DocNum").Specific.string)
    End Sub

    Private sItemID As String = ""

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDT_Form As SAPbouiCOM.DBDataSource
        Dim oDTRow_Mat() As DataRow
        Dim sSQL As String = ""
        Dim stxt As String
        oForm = SboApplication.Forms.Item(FormUID)
        ' When Form_ModuleHas maps this form UID to another form, the event is cancelled and that
        ' other form is brought forward; the Select Case below still runs.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    If Not pVal.BeforeAction Then
                        Dim i64RowtrueQuantity As Double = 0
                        Dim i64Quantity As Double = 0
                        Dim i64BaseQuantity As Double = 0
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    spValItemUID = pVal.ItemUID
                    ' After-action clicks on the F1 and F2 tabs switch PaneLevel, showing the
                    ' controls assigned to pane 1 or pane 2.
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "F1" Then
                            oForm.PaneLevel = 1
                        ElseIf Not pVal.BeforeAction AndAlso pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        End If
                    ElseIf pVal.ItemUID = "App" Then
                        If Not oForm.Mode = BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下执行此操作！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        Try
                            oForm.Freeze(True)
                            ' Quotes in DocNum are doubled so the value stays a valid SQL literal;
                            ' the status goes to the table directly, not through the form's data
                            ' source.
                            PublicClass.PublicFun.RecordSet("update [@SJ_SFXD] Set u_status = 'N' WHERE DocNum = '" & Replace(Trim(oForm.Items.Item("DocNum").Specific.String), "'", "''") & "'", Connection, "")
                            ' Menu 1304 is the standard refresh-record command, so the form
                            ' reloads the row with the new status.
                            SboApplication.ActivateMenuItem(1304)
                            SboApplication.SetStatusBarMessage("确认成功！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                        Finally
                            oForm.Freeze(False)
                        End Try
                    ElseIf pVal.BeforeAction Then
                        ' Before the Add/Update button (item "1") runs in add or update mode, Mat2
                        ' is checked so a document without material lines is never saved.
                        If pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            ' Menu_Del_MatErrRow runs on Mat2 with the U_MatCode key before
                            ' counting, so the emptiness test judges the matrix as that call
                            ' leaves it.
                            Menu_Del_MatErrRow("Mat2", "@SJ_SFXD2", oForm, "U_MatCode", "", "", "")
                            oMat = oForm.Items.Item("Mat2").Specific
                            ' Empty means no visible rows, or exactly one row with a blank
                            ' MatCode; for example, a single row whose MatCode is "" is refused.
                            If oMat.VisualRowCount = 0 OrElse (oMat.VisualRowCount = 1 AndAlso oMat.Columns.Item("MatCode").Cells.Item(1).Specific.String = "") Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                ' Cancelling the event stops the save; the freeze is released here
                                ' because Exit Sub skips the unfreeze further down.
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    ' Mat1 is looked up on every lost-focus event, whichever item raised it.
                    oMat = oForm.Items.Item("Mat1").Specific
                    If Not pVal.Before_Action Then
                        ' Auto-grows Mat1: leaving a non-empty ProtCode in the last visible row
                        ' appends a row through Menu_Add_MatrixRow. With 3 rows, leaving row 3
                        ' adds row 4, while leaving row 2 adds nothing.
                        If pVal.ColUID = "ProtCode" And pVal.ItemUID = "Mat1" And pVal.Row = oMat.VisualRowCount Then
                            If oMat.Columns.Item("ProtCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Menu_Add_MatrixRow("@SJ_SFXD1", "Mat1", oForm, "ProtCode", "")
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' After a pick, Get_CHOOSE_FROM_LIST_Value reads the named column of the first
                    ' selected row (index 0) and writes it to the target; each write has its own
                    ' Try so one failing field does not stop the rest.
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "ItemCode" Then
                            Try
                                oForm.Items.Item("ItemCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                            ' The item code is read again from the selection, not from the field;
                            ' ISNULL turns a missing DfltWH into '' so column 1 of the lookup is a
                            ' string.
                            sSQL = "select ItemName,isnull(DfltWH,'')DfltWH from OITM where ItemCode='" & Replace(Convert.ToString(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)), "'", "''") & "'"
                            oDTRow_Mat = Get_DataRow(sSQL, Connection, "")
                            Try
                                ' If OITM returns no row, indexing row 0 throws and the empty
                                ' Catch leaves ItemName unchanged; the warehouse is handled the
                                ' same way below.
                                oForm.Items.Item("ItemName").Specific.string = oDTRow_Mat(0).Item(0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("Warehouse").Specific.string = oDTRow_Mat(0).Item(1)
                            Catch ex As Exception
                            End Try

                        End If
                        If pVal.ItemUID = "Warehouse" Then
                            Try
                                oForm.Items.Item("Warehouse").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try

                        End If

                        ' Same lookup for a Mat1 row: the chosen item goes into ProtCode, its name
                        ' into ProtName and its default warehouse into WareCode of row pVal.Row.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "ProtCode" Then
                            oMat = oForm.Items.Item("Mat1").Specific
                            Try
                                oMat.Columns.Item("ProtCode").Cells.Item(pVal.Row()).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                            sSQL = "select ItemName,isnull(DfltWH,'')DfltWH from OITM where ItemCode='" & Replace(Convert.ToString(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)), "'", "''") & "'"
                            oDTRow_Mat = Get_DataRow(sSQL, Connection, "")
                            Try
                                oMat.Columns.Item("ProtName").Cells.Item(pVal.Row()).Specific.string = oDTRow_Mat(0).Item(0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("WareCode").Cells.Item(pVal.Row()).Specific.string = oDTRow_Mat(0).Item(1)
                            Catch ex As Exception
                            End Try

                        End If

                        ' A warehouse pick in Mat1 writes the WhsCode column of the selection into
                        ' WareCode of the picked row.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "WareCode" Then
                            oMat = oForm.Items.Item("Mat1").Specific
                            Try
                                oMat.Columns.Item("WareCode").Cells.Item(pVal.Row()).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try


                        End If

                        ' Same pattern for Mat2: item code into MatCode, name into MatName,
                        ' default warehouse into Entrepot.
                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "MatCode" Then
                            oMat = oForm.Items.Item("Mat2").Specific
                            Try
                                oMat.Columns.Item("MatCode").Cells.Item(pVal.Row()).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception
                            End Try
                            sSQL = "select ItemName,isnull(DfltWH,'')DfltWH from OITM where ItemCode='" & Replace(Convert.ToString(Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)), "'", "''") & "'"
                            oDTRow_Mat = Get_DataRow(sSQL, Connection, "")
                            Try
                                oMat.Columns.Item("MatName").Cells.Item(pVal.Row()).Specific.string = oDTRow_Mat(0).Item(0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat.Columns.Item("Entrepot").Cells.Item(pVal.Row()).Specific.string = oDTRow_Mat(0).Item(1)
                            Catch ex As Exception
                            End Try
                        End If

                        ' A warehouse pick in Mat2 overwrites Entrepot, which may replace the
                        ' item's default warehouse filled above.
                        If pVal.ItemUID = "Mat2" And pVal.ColUID = "Entrepot" Then
                            oMat = oForm.Items.Item("Mat2").Specific
                            Try
                                oMat.Columns.Item("Entrepot").Cells.Item(pVal.Row()).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "WhsCode", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Unexpected errors are shown with their full text in the status bar; BubbleEvent
            ' keeps whatever value it already had.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Handles two standard menus after they run: 1282 (Add) resets the form through Set_FormData,
    ''' and 1292 (Add Row) appends a Mat2 line.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' Mat2 is resolved on whichever form is active when the menu fires.
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        oForm = SboApplication.Forms.ActiveForm
        Try
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.Freeze(True)
                Set_FormData(oForm)
                oForm.Freeze(False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' When Mat2 has no visible rows it is reset first, then a row is added with
                ' MatCode as the key column.
                If oMat.VisualRowCount = 0 Then
                    Menu_Add_MatrixRest("@SJ_SFXD2", "Mat2", oForm)
                End If
                Menu_Add_MatrixRow("@SJ_SFXD2", "Mat2", oForm, "MatCode", "")
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only in the before-action phase. docFormXml names the embedded resource that holds the
    ''' form definition.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oXmldoc As New XmlDocument
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' Super users, and users whose form right for SJ_SFXD is "F", get every mode plus
            ' default values; all other users get the form in OK mode with view support.
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If PublicClass.PublicFun.Get_FormRight("SJ_SFXD", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            ' Sets the report type that printing pairs with the DocNum key from LayoutKeyInfo.
            oForm.ReportType = "A019"
            ' Opens on pane 1 to match the F1 tab.
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Prepares a blank document. It resets Mat2, selects the F1 tab, writes the database's current
    ''' date from Get_NowDate into U_TaxDate, U_StartDate and U_DueDate, and writes the signed-in
    ''' user into U_User. Form creation, menu 1282 and add-mode data events all call it.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate As String = Get_NowDate(Connection)
        Dim sU_User As String = SboApplication.Company.UserName
        Dim S_Item As String = "手动"
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        Try
            oForm.Freeze(True)
            Menu_Add_MatrixRest("@SJ_SFXD2", "Mat2", oForm)
            ' Clicking F1 raises a click event, so ItemEvent's F1 branch sets pane level 1.
            oForm.Items.Item("F1").Click(BoCellClickType.ct_Regular)
            Set_ItemValue_DBS("U_TaxDate", oForm, sDate, "@SJ_SFXD", "WL_XL")
            Set_ItemValue_DBS("U_StartDate", oForm, sDate, "@SJ_SFXD", "WL_XL")
            Set_ItemValue_DBS("U_DueDate", oForm, sDate, "@SJ_SFXD", "WL_XL")
            Set_ItemValue_DBS("U_User", oForm, sU_User, "@SJ_SFXD", "WL_XL")
            oForm.Visible = True
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        Dim oMat As SAPbouiCOM.Matrix
        oForm.Freeze(True)



        oForm.Freeze(False)

    End Sub

    ''' <summary>
    ''' After each form data event, the form is put back in a consistent state. Add mode reloads the
    ''' defaults. OK mode enables the standard Add (1282) and Find (1281) menus and applies the
    ''' U_Status rule.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDT_Form As SAPbouiCOM.DBDataSource
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            ' Item "Mat" must exist on the form, or this lookup throws before the Try.
            oMat = oForm.Items.Item("Mat").Specific
            oDT_Form = oForm.DataSources.DBDataSources.Item("@SJ_SFXD")
            Try
                oForm.Freeze(True)
                ' WL_XL is clicked before the mode is inspected.
                oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                    ' Status is trimmed before comparing. "Y" shows AppOK; any other value, such
                    ' as the 'N' written by the App button, hides AppOK and disables the header
                    ' fields and Mat.
                    If Trim(oDT_Form.GetValue("U_Status", 0)) = "Y" Then
                        oForm.Items.Item("AppOK").Visible = True
                    Else
                        oForm.Items.Item("AppOK").Visible = False
                        oForm.Items.Item("Mat").Enabled = False
                        oForm.Items.Item("ItemCode").Enabled = False
                        oForm.Items.Item("ItemName").Enabled = False
                        oForm.Items.Item("Warehouse").Enabled = False
                        oForm.Items.Item("PlansQty").Enabled = False
                        oForm.Items.Item("TaxDate").Enabled = False
                        oForm.Items.Item("StartDate").Enabled = False
                        oForm.Items.Item("DueDate").Enabled = False
                    End If

                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
End Class
End Namespace
