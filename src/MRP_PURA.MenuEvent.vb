' Runs the screens and menus of one SAP Business One form for the MRP_PURA class.
' MenuEvent_FormCreate builds the form from an embedded XML resource and sets its allowed modes
' from the user's rights. Set_FormData fills a blank form with defaults, both at creation and when
' menu 1282 is chosen. FormDataEvent reads the Status combo after each data operation and uses
' SetItemStatus to lock or unlock the editable items.
Namespace MMS
Partial Public Class MRP_PURA
    Inherits BaseForm
    '菜單事件
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' The active form is read before the menu ID is checked, and each branch acts only after
        ' the menu action has run.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Try
            ' Menus 1288 to 1291 turn both 1281 and 1282 back on.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Gives the blank form one empty row in Mat1 and in Mat2 and makes the Mat2 headers sortable.
    ''' It enables Mat3 and two checkboxes, shows pane 1, fills User and Date, and freezes the form
    ''' throughout so it redraws once.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat1").Specific
        oMatrix.AutoResizeColumns()
        oMatrix.AddRow(1, -1)

        oMatrix = oForm.Items.Item("Mat2").Specific
        oMatrix.Columns.Item("ItemCode").TitleObject.Sortable = True
        oMatrix.Columns.Item("PO").TitleObject.Sortable = True
        oMatrix.Columns.Item("OWORNO").TitleObject.Sortable = True
        oMatrix.Columns.Item("ItemCode").TitleObject.Sortable = True
        oMatrix.Columns.Item("ODate").TitleObject.Sortable = True
        oMatrix.AddRow(1, -1)

        oForm.Items.Item("Mat3").Enabled = True
        oForm.Items.Item("ChkDate").Enabled = True
        oForm.Items.Item("ChkApp").Enabled = True

        oForm.PaneLevel = 1

        ' The current company user name goes into User, and 0 is passed for Date.
        Call PublicClass.PublicFun.Set_ItemValue("User", oForm, SboApplication.Company.UserName, "WL_XL")
        Call PublicClass.PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")
        oForm.Items.Item("Date").Enabled = True
        Call PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MMS800T", "Mat2", oForm)
        oForm.Freeze(False)
    End Sub
    '創建表單
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New System.Xml.XmlDocument

        ' Creation runs only before the action, with GlobalObject.FormCount passed to the form
        ' builder.
        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml),
                                                      GlobalObject.FormCount, "")
            ' Super users and users with right "F" get the defaults. Any other right gives an
            ' OK-mode form limited to Find, View and Ok, with no default rows.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MRP_PURA", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = CInt(SAPbouiCOM.BoAutoFormMode.afm_All)
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    ' The mode flags are combined by adding their values.
                    oForm.SupportedModes = CInt(SAPbouiCOM.BoAutoFormMode.afm_Find + SAPbouiCOM.BoAutoFormMode.afm_View)
                    oForm.SupportedModes = oForm.SupportedModes + CInt(SAPbouiCOM.BoAutoFormMode.afm_Ok)
                End If
            Else
                Set_FormData(oForm)
            End If

            ' The form is shown only after all setup has finished.
            oForm.Visible = True
        End If
    End Sub
    'WorkList_XL
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        ' Errors are ignored here, but Finally still unfreezes the form.
        Try
            oForm.Freeze(True)
            ' Focus moves to WL_XL before the other items change state.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.Items.Item("Mat3").Enabled = bBoolean
            oForm.Items.Item("ChkDate").Enabled = bBoolean
            oForm.Items.Item("ChkApp").Enabled = bBoolean
            oForm.Items.Item("ChkWs").Enabled = bBoolean
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' A Status of "Y" locks the items and "N" unlocks them, while any other value leaves them
        ' unchanged.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Try
                If oForm.Items.Item("Status").Specific.selected.value = "Y" Then
                    Call SetItemStatus(False, oForm)
                ElseIf oForm.Items.Item("Status").Specific.selected.value = "N" Then
                    Call SetItemStatus(True, oForm)
                End If
            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End Try
        End If
    End Sub
End Class
End Namespace
