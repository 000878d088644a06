' Drives a SAP Business One document form whose header is bound to "@SJ_ORDR" and whose line
' matrix "Mat1" is bound to "@SJ_ORDR1". Form creation loads the layout from an embedded resource,
' checks the user's rights, and then either prepares a blank document or opens the form for
' viewing. Item events add a matrix row once the last ShipDate is filled, stop a save that has no
' lines, and close the form after a successful add. Form_ModuleHas and Module_FormModuleHas are
' shared lookups that pair this form with another form, and closing this form removes both
' entries. After a record is loaded or added, the form is reset for new entry or has its record
' menus enabled.
Imports PublicClass

Namespace MMS
Public Class SJ_ORDR
    Inherits BaseForm
    Dim sItemID As String = ""
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oRow As Integer
        oForm = SboApplication.Forms.Item(FormUID)
        ' While this form's UID is a key, the event is cancelled and the paired form is brought
        ' forward instead. The Select Case below still runs.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    oMatrix = oForm.Items.Item("Mat1").Specific
                    If pVal.Before_Action = False Then
                        oRow = oMatrix.VisualRowCount
                        ' A row is added only when focus leaves the ShipDate cell of the last
                        ' visible row. For example, with three rows, leaving a filled row 3 adds
                        ' row 4, but leaving row 2 adds nothing.
                        If pVal.ColUID = "ShipDate" And pVal.ItemUID = "Mat1" And pVal.Row = oMatrix.VisualRowCount Then
                            If oMatrix.Columns.Item("ShipDate").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Call PublicFun.Menu_Add_MatrixRow("@SJ_ORDR1", "Mat1", oForm, "ShipDate", "")
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            ' This runs before the emptiness check, so the row count tested below
                            ' is taken after the helper has processed the matrix.
                            Call PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_ORDR1", oForm, "U_Qty")
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            ' No rows, or a single row with an empty Qty, counts as no data, so the
                            ' save is cancelled.
                            If oMatrix.VisualRowCount = 0 OrElse (oMatrix.VisualRowCount = 1 AndAlso oMatrix.Columns.Item("Qty").Cells.Item(1).Specific.string = "") Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                ' The form is unfrozen before the early exit so it is not left
                                ' frozen after the cancelled save.
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
                        ' The form closes only if it is in add mode once the save has succeeded.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Close()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
            End Select
        Catch ex As Exception
            ' Any exception is shown on the status bar and is not rethrown, so BubbleEvent keeps
            ' whatever value it already had.
            SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, MainForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim dbItem As SAPbouiCOM.DBDataSource
        Dim oRow As Integer
        oForm = SboApplication.Forms.ActiveForm
        oMatrix = oForm.Items.Item("Mat1").Specific
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then '添加
            oForm = SboApplication.Forms.ActiveForm
            ' This uses the same helper and column as the ShipDate lost-focus path, but it runs
            ' after the menu action regardless of which row is current.
            Call PublicFun.Menu_Add_MatrixRow("@SJ_ORDR1", "Mat1", oForm, "ShipDate", "")
        End If
    End Sub
    Public Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New System.Xml.XmlDocument
        If pVal.BeforeAction = True Then
            ' The form XML is read from the manifest resource named by docFormXml, and the form is
            ' built from it.
            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' Superusers, and users whose SJ_ORDR right is "F", get every form mode and a
            ' pre-filled new document. All other users get an OK-mode form whose supported modes
            ' start from view-only.
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicFun.Get_FormRight("SJ_ORDR", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Call Set_FormData(oForm)
                Call Set_FormData(oForm)
            End If
            ' The form becomes visible only after its mode and data have been set.
            oForm.Visible = True
        End If
    End Sub
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm()
        ' The active form's DocNum text is used as the layout key. This matches the ReportType
        ' "A101" that Set_FormData assigns.
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub
    ''' <summary>
    ''' Switches the form to add mode and fills U_Date with the date from Connection and U_User with
    ''' the current user. It then resets the line matrix and resizes its columns. The freeze around
    ''' these steps batches the screen updates.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim NowDate, UserName, DocNum, sSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim SeriesDT As DataTable
        Dim SeriesDr() As DataRow
        oMatrix = oForm.Items.Item("Mat1").Specific
        NowDate = PublicFun.Get_NowDate(Connection)
        UserName = SboApplication.Company.UserName
        DocNum = ""
        oForm.Freeze(True)
        oForm.ReportType = "A101"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        Call PublicFun.Set_ItemValue_DBS("U_Date", oForm, NowDate, "@SJ_ORDR", "WL_XL")
        Call PublicFun.Set_ItemValue_DBS("U_User", oForm, UserName, "@SJ_ORDR", "WL_XL")
        Call PublicFun.Menu_Add_MatrixRest("@SJ_ORDR1", "Mat1", oForm)
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Acts only after the data action. An add leaves the form in add mode, so it is refilled for
    ''' the next document. A loaded record leaves it in OK mode, so menus 1281 and 1282 are enabled.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim ObjForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim dbItem As SAPbouiCOM.DBDataSource
        Dim MaxCode, MaxName, sSQL, UName, str, WLCode As String
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim ExitCodeDt As DataTable
        Dim ExitCodeDr() As DataRow
        If BusinessObjectInfo.BeforeAction = False Then
            ObjForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMatrix = ObjForm.Items.Item("Mat1").Specific
            dbItem = ObjForm.DataSources.DBDataSources.Item("@SJ_ORDR")
            Try
                ObjForm.Freeze(True)
                ObjForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                If ObjForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Call Set_FormData(ObjForm)
                ElseIf ObjForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ObjForm.EnableMenu("1282", True)
                    ObjForm.EnableMenu("1281", True)
                End If
            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString(), SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                ' The form is unfrozen in Finally so that an exception in the steps above cannot
                ' leave it frozen.
                ObjForm.Freeze(False)
            End Try
        End If
    End Sub

End Class
End Namespace
