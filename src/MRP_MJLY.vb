' Runs an SAP Business One form with a header table @SJ_MMSMJLY and a line matrix Mat1 bound to
' @SJ_MMSMJLY1, holding item codes, names and quantities. ItemEvent handles item picks from a
' choose-from-list, linked-object jumps, resizing and the Confirm and work-order link buttons.
' MenuEvent handles record menus and row add/delete. Set_FormData fills default date and user
' whenever a blank add-mode form is shown. A header Status of "Y", set by Confirm, locks the
' matrix, remark and work-order fields, and FormDataEvent reapplies that lock each time a record
' is loaded.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Xml
Imports PublicClass

Namespace MMS
Public Class MRP_MJLY
    Inherits BaseForm
 
    Public Shared sCardCode As String
    Public Sub New()
        MyBase.New()
    End Sub


    '******************************
    '      Item_Event
    '******************************
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim i As Integer

        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        '事件滤过
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If oForm.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item(pVal.ItemUID).Specific
                        Try
                            ' When the link cannot be resolved, the error is shown on the
                            ' status bar.
                            SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, FormCount, SboApplication, Connection)
                            FormCount = FormCount + 1
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            ' Freeze is released here whether or not the linked form opened.
                            oForm.Freeze(False)
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim oDBDataSource As SAPbouiCOM.DBDataSource
                        Dim oDataTable As SAPbouiCOM.DataTable

                        oMatrix = oForm.Items.Item("Mat1").Specific
                        oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMJLY1")

                        ' Values typed into the matrix are pushed into the data source first,
                        ' since LoadFromDataSource below rewrites the whole matrix from it and
                        ' would otherwise drop them.
                        oMatrix.FlushToDataSource()

                        oDataTable = CType(pVal, Object).SelectedObjects
                        If oDataTable.Rows.Count > 0 Then
                            For i = 0 To oDataTable.Rows.Count - 1
                                Try
                                    ' pVal.Row is 1-based and the data source is 0-based, so
                                    ' picked items are inserted from the clicked row down; for
                                    ' example, picking two items on row 3 inserts records at
                                    ' indices 2 and 3. Each new line starts with quantity 1, and a
                                    ' failure on one record is ignored so the rest are still
                                    ' added.
                                    oDBDataSource.InsertRecord(pVal.Row - 1 + i)
                                    oDBDataSource.SetValue("U_ItemCode", pVal.Row - 1 + i, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", i))
                                    oDBDataSource.SetValue("U_ItemName", pVal.Row - 1 + i, PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", i))
                                    oDBDataSource.SetValue("U_Qty", pVal.Row - 1 + i, 1)
                                Catch ex As Exception
                                End Try
                            Next

                        End If

                        oMatrix.LoadFromDataSource()
                    End If
               
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    oForm = SboApplication.Forms.Item(FormUID)
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' The frame RECT is stretched to enclose Mat1 with a margin: with
                        ' RECT.Left 10, Mat1.Left 20 and Mat1.Width 500, the width becomes 20 - 10
                        ' + 500 + 5 = 515; the height works the same way with a 10-pixel margin.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Before button 1 saves or adds, the helper is given Mat1, its line table
                        ' and U_ItemCode as the key column to check.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_MMSMJLY1", oForm, "U_ItemCode", "", "", "")
                        End If
                    Else
                        If pVal.ItemUID = "Confirm" And pVal.BeforeAction = False Then
                            Dim oDatasource As SAPbouiCOM.DBDataSource

                            ' Confirm marks the header status "Y", forces update mode and clicks
                            ' button 1 so the status is saved at once, then locks the editable
                            ' items.
                            oDatasource = oForm.DataSources.DBDataSources.Item("@SJ_MMSMJLY")
                            oDatasource.SetValue("U_Status", 0, "Y")
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            SetItemStatus(False, oForm)
                        ElseIf pVal.ItemUID = "LOWORNO" Then
                            If pVal.BeforeAction = False Then
                                If pVal.InnerEvent = False Then BubbleEvent = False
                                If Trim(oForm.Items.Item("OWORNO").Specific.String) <> "" Then
                                    ' Single quotes in the typed work-order number are doubled
                                    ' before it is placed in the query text; the first column of
                                    ' the first returned row is the DocEntry that opens form 202.
                                    RecordSet = PublicFun.Get_DataRow("select docentry from owor where docnum = '" & Replace(Trim(oForm.Items.Item("OWORNO").Specific.String), "'", "''") & "'", Connection, "")
                                    SboApplication.OpenForm(202, "202", RecordSet(0)(0))
                                End If
                            End If
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form stays in add mode, so the defaults are
                    ' refilled for the next document.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Try
                                Call Set_FormData(oForm)
                            Catch ex As Exception

                            End Try
                        End If
                    End If

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '******************************
    '      Menu_Event
    '******************************
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form

        ' Menu events carry no form UID, so the active form is the one acted on.
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' The record-navigation menus (1288 to 1291) re-enable Add and Find and return to the
            ' first pane.
            If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", True)
                oForm.PaneLevel = 1
            ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Call Set_FormData(oForm)
            ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' Add Row (1292) appends a line to Mat1 using ItemCode as the key column.
                Call PublicFun.Menu_Add_MatrixRow("@SJ_MMSMJLY1", "Mat1", oForm, "ItemCode", "")
            ElseIf pVal.MenuUID = "1293" Then
                If pVal.BeforeAction = False Then
                    ' Outside add mode, after a row is deleted, button 1 is clicked so the
                    ' change goes through at once.
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    End If
                Else
                    '判断是否删除记录
                    If pVal.BeforeAction = True Then
                        ' Before a row is deleted the user confirms in the current UI language; a
                        ' "No" cancels the menu, while a "Yes" outside add mode switches to update
                        ' mode so the deletion is saved.
                        If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                            If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        Else
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(eventInfo.FormUID)

    End Sub

    '数据处理
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim sDate As String
        Dim sUser As String

        ' The date comes from the database connection and the user from the logged-in company
        ' session, and both are written to the header fields behind WL_XL.
        sDate = PublicFun.Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName

        ' Freezing stops the form repainting while the matrix and header are reset.
        oForm.Freeze(True)

        Call PublicFun.Menu_Add_MatrixRest("@SJ_MMSMJLY1", "Mat1", oForm)

        Dim oMatrix As SAPbouiCOM.Matrix
        PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, sDate, "@SJ_MMSMJLY", "WL_XL")

        PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, sUser, "@SJ_MMSMJLY", "WL_XL")


        oMatrix = oForm.Items.Item("Mat1").Specific
        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)

    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
 
        ' Work is done only before the menu action: the form is built from the embedded resource
        ' named by docFormXml.
        If pVal.BeforeAction = True Then

            oForm = PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", MMS_INIT.sTitleKeyName)

            ' Super users, and other users whose MRP_MJLY right is "F", get all modes and the
            ' add-mode defaults; any other user gets a view-only form in OK mode.
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicFun.Get_FormRight("MRP_MJLY", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                End If
            Else
                Call Set_FormData(oForm)
            End If
            oForm.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Same as SetItemStatus, with the form frozen while the items change.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        oForm.Freeze(True)

        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oForm.Items.Item("Mat1").Enabled = bBoolean

        oForm.Items.Item("Remark").Enabled = bBoolean

        oForm.Items.Item("OWORNO").Enabled = bBoolean

        oForm.Freeze(False)

    End Sub

    Private Sub SetItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)

        ' Focus is moved to WL_XL first, since an item that holds focus cannot be disabled.
        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        oForm.Items.Item("Mat1").Enabled = bBoolean

        oForm.Items.Item("Remark").Enabled = bBoolean

        oForm.Items.Item("OWORNO").Enabled = bBoolean

    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form

        ' After a record is loaded or saved, the Status combo decides the lock: "Y" disables Mat1,
        ' Remark and OWORNO and "N" enables them; any other value leaves them as they are.
        If BusinessObjectInfo.BeforeAction = False Then
            oform = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If Trim(oform.Items.Item("Status").Specific.selected.value) = "Y" Then
                SetItemStatus(False, oform)
            ElseIf Trim(oform.Items.Item("Status").Specific.selected.value) = "N" Then
                SetItemStatus(True, oform)
            End If
        End If
    End Sub
End Class
End Namespace
