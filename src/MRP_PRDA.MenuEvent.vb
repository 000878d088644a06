' Handles menu, button and data events for the MRP_PRDA form and sets up its fields and matrices.
' MenuEvent sends each menu to a handler that switches the add and find menus, and Menu_Add
' re-runs Set_FormData to start a new document. MenuEvent_FormCreate builds the form and picks its
' modes from the user's rights. FormDataEvent and SetItemStatus lock or unlock the inputs from the
' Status value.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Partial Public Class MRP_PRDA
    Inherits BaseForm

    Private Sub Item_ITEM_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' Acts only after item "1" has finished without error, and only if the form is still in
        ' add mode.
        If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
            If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                ' Runs sUpdateStr on the shared Connection and keeps the result in the RecordSet
                ' field.
                RecordSet = PublicFun.RecordSet(sUpdateStr, Connection, "")
            End If
        End If

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        If pVal.MenuUID = "1282" Then
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then 'Find Mode
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            Menu_Navigate(pVal)
        End If

    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)

        ' The form stays frozen while the matrices and fields are set, and is thawed at the end of
        ' the method.
        oForm.Freeze(True)
        Dim MatrixObj As SAPbouiCOM.Matrix
        MatrixObj = oForm.Items.Item("Mat1").Specific()
        MatrixObj.AutoResizeColumns()
        ' Gives Mat1 one starting row.
        MatrixObj.AddRow(1)

        MatrixObj = oForm.Items.Item("Mat2").Specific()

        MatrixObj.Columns.Item("ItemCode").TitleObject.Sortable = True
        MatrixObj.Columns.Item("PO").TitleObject.Sortable = True

        oForm.Items.Item("ChkWs").Enabled = True

        oForm.PaneLevel = 1

        ' Fills User with the current user name and Date with 0, passing "WL_XL" to each call.
        PublicFun.Set_ItemValue("User", oForm, GlobalObject.SboApplication.Company.UserName, "WL_XL")
        PublicFun.Set_ItemValue("Date", oForm, 0, "WL_XL")
        ' Resets Mat2 through Menu_Add_MatrixRest against the @SJ_MMS100T table.
        PublicFun.Menu_Add_MatrixRest("@SJ_MMS100T", "Mat2", oForm)
        oForm.Freeze(False)

    End Sub

    ''' <summary>
    ''' 创建表单
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, bModule As Boolean)

        ' The form is built in the before-action phase and shown at the end of this block.
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)

            ' Super users and users whose right for "MRP_PRDA" is "F" get the full setup. Any
            ' other right gets an OK-mode form with no call to Set_FormData, so Mat1 gets no
            ' starting row.
            If Not PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, Connection) Then
                If PublicFun.Get_FormRight("MRP_PRDA", GlobalObject.SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    ' Adds 4 to the view-only mode flags.
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If

    End Sub

    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form

        ' Runs in both the before and after phases, because BeforeAction is not checked.
        oForm = GlobalObject.SboApplication.Forms.ActiveForm

        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)

    End Sub

    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            ' After the switch to find mode, the Find menu is turned off and Add stays on.
            oForm.EnableMenu("1281", False)
        End If

    End Sub

    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            ' After switching to add mode, turns off Add, turns on Find and fills the form again.
            Set_FormData(oForm)
        End If

    End Sub

    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Try

                ' Status "Y" or "C" locks ChkWs and both matrices, and "N" unlocks them. Any other
                ' value leaves them as they are.
                If (oForm.Items.Item("Status").Specific.selected.value = "Y") Or (oForm.Items.Item("Status").Specific.selected.value = "C") Then
                    SetItemStatus(False, oForm)
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("Mat2").Enabled = False
                ElseIf oForm.Items.Item("Status").Specific.selected.value = "N" Then
                    SetItemStatus(True, oForm)
                    oForm.Items.Item("Mat1").Enabled = True
                    oForm.Items.Item("Mat2").Enabled = True
                End If

            Catch ex As Exception
                ' Any error here is shown on the status bar as the full exception text.
                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' 设置单据按钮状态
    ''' </summary>
    Private Sub SetItemStatus(ByVal bBoolean As Boolean, oForm As SAPbouiCOM.Form)

        Try
            oForm.Freeze(True)
            ' Clicks WL_XL first so that ChkWs does not hold focus when it is turned on or off.
            oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
            oForm.Items.Item("ChkWs").Enabled = bBoolean
        Catch ex As Exception
            ' The error is passed on to FormDataEvent, and Finally still thaws the form.
            Throw
        Finally
            oForm.Freeze(False)
        End Try
    End Sub


End Class
End Namespace
