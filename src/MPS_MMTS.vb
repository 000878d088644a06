' Runs a SAP Business One form for a master record. The header holds craft and process codes and a
' picture, and a check-point matrix is bound to the @SJ_MMSMMTS1 data source. MenuEvent_FormCreate
' builds the form from an embedded XML resource and, depending on the user's rights, sets up the
' choose-from-list filter through Set_ChooseFromData and the default values through Set_FormData.
' ItemEvent and MenuEvent then keep a blank row at the end of the matrix, copy list picks into
' rows and fields, open linked master forms, and lock the header keys once a record is saved or
' browsed. Picture selection runs on its own STA thread in Import_add, and a double-click opens
' the picture file through the shell.
Imports PublicClass

Namespace MMS
''' <summary>
''' Form handler whose ItemEvent and MenuEvent override BaseForm. Shared state (application,
''' connection, last record set, form maps) lives in GlobalObject.
''' </summary>
Public Class MPS_MMTS
    Inherits BaseForm
    ''' <summary>
    ''' Name of the matrix line data source. Set_FormData uses it to reset the matrix, while the
    ''' other methods spell the same name out literally, so a rename must change both.
    ''' </summary>
    Private sTable As String = "@SJ_MMSMMTS1"
    Private sCol As String = "CheckPoint"
    Public Shared sCardCode As String

    ''' <summary>
    ''' Handles the item events of this form. A BeforeAction True pass runs before the platform acts
    ''' and can veto it by setting BubbleEvent to False; a False pass runs afterwards. Exceptions
    ''' end up in the status bar and are not propagated.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' When this form is mapped to another form, the event is cancelled and focus moves to that
        ' form. The rest of the handler is skipped.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    ' Stretches the RECT frame around the matrix with a margin of 5 on the right
                    ' and 10 below. For example, RECT.Left 10, Mat.Left 15 and Mat.Width 400 give
                    ' a width of 15 - 10 + 400 + 5 = 410.
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        Dim oDt As SAPbouiCOM.DataTable = pVal.SelectedObjects
                        ' A matrix pick fills the whole row. pVal.Row is 1-based while data source
                        ' offsets are 0-based, hence Row - 1. The flush comes first so that edits
                        ' in other rows survive the reload further down.
                        If pVal.ItemUID = "Mat" And pVal.ColUID = "InspeCode" And oDt IsNot Nothing Then
                            Dim oMatrix As SAPbouiCOM.Matrix
                            Dim DbDs As SAPbouiCOM.DBDataSource
                            DbDs = oForm.DataSources.DBDataSources.Item("@SJ_MMSMMTS1")
                            oMatrix = oForm.Items.Item("Mat").Specific
                            oMatrix.FlushToDataSource()
                            ' Each field has its own Try, so a column missing from the selection
                            ' skips only that field and the remaining fields are still copied.
                            Try
                                DbDs.SetValue("U_InspeCode", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                DbDs.SetValue("U_InspeName", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                DbDs.SetValue("U_InspeType", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                DbDs.SetValue("U_FieldType", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0))
                            Catch ex As Exception
                            End Try
                            Try
                                DbDs.SetValue("U_SubRemark", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0))
                            Catch ex As Exception
                            End Try
                            ' The reload shows the written values, and the click puts focus back
                            ' on the row that was just filled.
                            oMatrix.LoadFromDataSource()
                            oMatrix.Columns.Item("InspeCode").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ElseIf pVal.ItemUID = "ProCode" And oDt IsNot Nothing Then
                            Try
                                oForm.Items.Item("ProCode").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("ProName").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception
                            End Try
                        ElseIf pVal.ItemUID = "CraftCode" And oDt IsNot Nothing Then
                            Try
                                oForm.Items.Item("CraftCode").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oForm.Items.Item("CraftName").Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception
                            End Try
                        End If
                        ' Any pick marks a loaded record as modified so it gets saved. Add mode is
                        ' left as it is.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    ' Only the InspeCode link arrow is handled here. The code opens a master form
                    ' only when it exists in @SJ_MMSINIS; otherwise the click does nothing.
                    If pVal.ItemUID = "Mat" And pVal.ColUID = "InspeCode" And pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        Dim sSql As String
                        oMatrix = oForm.Items.Item("Mat").Specific
                        ' Single quotes in the cell text are doubled so the value stays inside the
                        ' SQL string literal.
                        sSql = " select Code from [@SJ_MMSINIS] where Code = '" & Replace(oMatrix.Columns.Item("InspeCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'  "
                        GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                        If GlobalObject.RecordSet.Length > 0 Then
                            Dim oForm2 As SAPbouiCOM.Form
                            ' Creates the master form from the embedded resource, positioned on
                            ' the code returned by the query.
                            oForm2 = PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.检验项目.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "InspeCode", MMS_INIT.sTitleKeyName)
                            oForm = oForm2
                            oForm.Visible = True
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add the form is still in add mode, ready for the next
                    ' record, so the defaults are filled again and both row menus are enabled.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oForm)
                        oForm.EnableMenu("1292", True)
                        oForm.EnableMenu("1293", True)
                    ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        PublicFun.Menu_Add_MatrixRow("@SJ_MMSMMTS1", "Mat", oForm, "CheckPoint", "")
                        oForm.EnableMenu("1292", True)
                        oForm.EnableMenu("1293", True)
                        oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oForm.Items.Item("CraftCode").Enabled = False
                        oForm.Items.Item("ProCode").Enabled = False
                        oForm.Items.Item("ProName").Enabled = False
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' When a check point changes and the last row now has a value, a new blank row
                    ' is appended, so the matrix always ends with an empty entry row. Freeze hides
                    ' the redraw, and the click returns focus to the edited row.
                    If pVal.ItemUID = "Mat" And pVal.ColUID = "CheckPoint" And pVal.BeforeAction = False And pVal.ItemChanged = True Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        If oMatrix.Columns.Item("CheckPoint").Cells.Item(oMatrix.RowCount).Specific.string <> "" Then
                            oForm.Freeze(True)
                            PublicFun.Menu_Add_MatrixRow("@SJ_MMSMMTS1", "Mat", oForm, "CheckPoint", "")
                            oMatrix.Columns.Item("CheckPoint").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oForm.Freeze(False)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' A double-click on the picture hands its stored path to Image_Load.
                    If pVal.ItemUID = "ImageTT" And pVal.BeforeAction = False Then
                        Dim strFileName As String = oForm.Items.Item("ImageTT").Specific.picture
                        Image_Load(strFileName, BubbleEvent)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Before the main button saves in add or update mode, focus leaves the
                        ' matrix and rows are cleaned by key U_CheckPoint. If one visible row
                        ' remains and its check point is empty, the save is cancelled with a
                        ' status message and focus goes to that cell.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat").Specific
                            PublicFun.Menu_Del_MatErrRow("Mat", "@SJ_MMSMMTS1", oForm, "U_CheckPoint", "", "", "")
                            If oMatrix.VisualRowCount = 1 Then
                                If oMatrix.Columns.Item("CheckPoint").Cells.Item(1).Specific.string = "" Then
                                    GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    oMatrix.Columns.Item("CheckPoint").Cells.Item(1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        Else
                            ' The picture button needs the SCT001 system parameter, which holds
                            ' the default folder. With no such row the click is cancelled and the
                            ' user is told to maintain it. With a row but an empty value, no
                            ' dialog opens and only the mode changes.
                            If pVal.ItemUID = "InPicture" Then
                                Dim sSql As String
                                sSql = " select isnull(Name,'') from [@SJ_MMSSCT] Where Code = 'SCT001'  "
                                GlobalObject.RecordSet = PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
                                If GlobalObject.RecordSet.Length > 0 Then
                                    If GlobalObject.RecordSet(0)(0) <> "" Then
                                        Dim iRow As String = GlobalObject.RecordSet.Length
                                        ' The file dialog needs a single-threaded apartment, so it
                                        ' runs on a new STA thread. This handler returns at once,
                                        ' so the mode below is set before the user has picked a
                                        ' file.
                                        Dim th As New Threading.Thread(AddressOf Me.Import_add)
                                        th.SetApartmentState(Threading.ApartmentState.STA)
                                        th.Start()
                                    End If
                                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                                    End If
                                Else
                                    GlobalObject.SboApplication.SetStatusBarMessage("请在【系统参数表】维护相关信息： [Code]-SCT001 / [Name]-检验图默认打开文件夹路径!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                    If pVal.BeforeAction = False Then
                        ' The link arrow beside ProCode opens the process master for the entered
                        ' code. An unknown code gives a status message naming that code.
                        If pVal.ItemUID = "LProCode" Then
                            Dim oForm2 As SAPbouiCOM.Form
                            Dim sSql As String
                            sSql = " select Code from [@SJ_MMSOPRE] where Code = '" & Replace(oForm.Items.Item("ProCode").Specific.string, "'", "''") & "'  "
                            GlobalObject.RecordSet = PublicFun.RecordSet(sSql, GlobalObject.Connection, "")
                            If GlobalObject.RecordSet.Length > 0 Then
                                oForm2 = PublicFun.FormCreate_MasterUDO(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.工序资源设置.xml"), GlobalObject.RecordSet(0)(0), GlobalObject.FormCount, "OPCode", MMS_INIT.sTitleKeyName)
                                oForm = oForm2
                                oForm.Visible = True
                            Else
                                GlobalObject.SboApplication.SetStatusBarMessage("未在【工序】中找到记录的对象 工序代码-'" & oForm.Items.Item("ProCode").Specific.string & "',请检查工序主数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        ElseIf pVal.ItemUID = "F1" Then
                            ' Tabs F1 and F2 switch the form between panes 1 and 2.
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Before close, the link between this form and the form mapped to it is
                    ' removed from both dictionaries. The other form is then no longer redirected
                    ' by the check at the top of this handler.
                    If pVal.BeforeAction = True Then
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The full exception text, including the stack, is shown as an error in the status
            ' bar.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles menu commands against the currently active form. Each branch acts only in the pass
    ''' (before or after) that its condition names.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm

        ' Menu 1292, after it runs, appends a blank check-point row.
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            PublicFun.Menu_Add_MatrixRow("@SJ_MMSMMTS1", "Mat", oForm, "CheckPoint", "")
        ElseIf pVal.MenuUID = "1293" Then
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            ' Menu 1293 first asks for confirmation in the user's language. Yes marks a loaded
            ' record as modified, and No cancels the menu. In the after pass, Menu_Del_MatRow
            ' trims trailing empty rows and keeps one blank row.
            If pVal.BeforeAction = True Then
                If PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If
                Else
                    BubbleEvent = False
                End If
            Else
                oForm.Freeze(True)
                Menu_Del_MatRow("@SJ_MMSMMTS1", "Mat", oForm, "U_CheckPoint", "", "", "")
                oForm.Freeze(False)
            End If
        ElseIf pVal.MenuUID = "1282" Then
            ' Menu 1282 turns on AutoManaged before leaving a non-add mode. Once in add mode, it
            ' unlocks the header keys, swaps which of 1282 and 1281 is enabled, and refills the
            ' defaults.
            If pVal.BeforeAction = True And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                oForm.AutoManaged = True
            ElseIf pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                oForm.Freeze(True)
                oForm.AutoManaged = True
                oForm.Items.Item("CraftCode").Enabled = True
                oForm.Items.Item("ProCode").Enabled = True
                oForm.Items.Item("ProName").Enabled = True
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
                oForm.Freeze(False)
            End If
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = True And oForm.Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
            oForm.AutoManaged = True
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
            oForm.Freeze(True)
            oForm.AutoManaged = False
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
            PublicFun.Menu_Add_MatrixRow("@SJ_MMSMMTS1", "Mat", oForm, "CheckPoint", "")
            oForm.Items.Item("CraftCode").Enabled = False
            oForm.Items.Item("ProCode").Enabled = False
            oForm.Items.Item("ProName").Enabled = False
            oForm.Freeze(False)
        End If

    End Sub

    ''' <summary>
    ''' Creates the form only in the before-action pass. docFormXml names the embedded XML resource
    ''' that defines the form layout.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim oXmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)

            ' Superusers, and users whose NORMERA_MMTS right is "F", get every mode (-1 sets all
            ' flags) along with the list filter and defaults. Every other user may only view and
            ' find.
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicFun.Get_FormRight("NORMERA_MMTS", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_ChooseFromData(oForm)
                    Set_FormData(oForm)
                Else
                    ' For these users neither the choose-from-list filter nor the default values
                    ' are set up.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The mode values are bit flags, so adding Find to View allows both.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_ChooseFromData(oForm)
                Set_FormData(oForm)
            End If
            oForm.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Fills the defaults for a new record. DocUser gets the system user name, DocDate is passed 0,
    ''' the first pane is selected and the matrix is reset through Menu_Add_MatrixRest. Called at
    ''' creation, after a successful add and after switching to add mode.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.sSysUserName, "WL_XL")
        PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        PublicFun.Menu_Add_MatrixRest(sTable, "Mat", oForm)
        oForm.Visible = True
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Restricts CFL_CraftCode to routing codes not yet tied to a template. The new conditions are
    ''' appended to the ones the list already holds, and CFL_ProCode is left unchanged.
    ''' </summary>
    Private Sub Set_ChooseFromData(ByVal oForm As SAPbouiCOM.Form)
        Dim oCFL As SAPbouiCOM.ChooseFromList
        Dim oCFL2 As SAPbouiCOM.ChooseFromList
        Dim oConds As SAPbouiCOM.Conditions
        Dim oCond As SAPbouiCOM.Condition
        Dim oRecordSet As System.Data.DataRow()
        Dim sqlstr As String

        oCFL = oForm.ChooseFromLists.Item("CFL_CraftCode")
        oCFL2 = oForm.ChooseFromLists.Item("CFL_ProCode")
        oConds = oCFL.GetConditions()
        oCond = Nothing

        ' Picks routing codes with U_OPType D or E whose U_OPName is not yet used as a process in
        ' any template. Each code becomes one condition, and the conditions are joined by OR.
        sqlstr = " select Code From [@SJ_MMSROUT] " & vbLf &
                 " Where ( U_OPType = 'D' " & vbLf &
                 " OR U_OPType = 'E')  " & vbLf &
                 " And U_OPName  " & vbLf &
                 vbTab & "Not in " & vbLf &
                 vbTab & "   (" & vbLf &
                 " Select T0.U_ProCode" & vbLf &
                 vbTab & vbTab & " From  [@SJ_MMSMMTS] T0 LEFT JOIN (SELECT DISTINCT Code,U_OPName FROM [@SJ_MMSROUT]) T1 " & vbLf &
                 vbTab & vbTab & " ON T0.U_CraftCode = T1.Code" & vbLf &
                 vbTab & vbTab & ") "

        ' Each returned row must have a Code column, which is read by name below.
        oRecordSet = PublicFun.Get_DataRow(sqlstr, GlobalObject.Connection, "")

        If oRecordSet.Length > 0 Then
            For i As Integer = 0 To oRecordSet.Length - 1
                ' Adds one equality per code, linked by OR. For example, codes R1 and R2 give Code
                ' = R1 OR Code = R2.
                oCond = oConds.Add()
                oCond.Alias = "Code"
                oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                oCond.CondVal = oRecordSet(i).Item("Code")
                oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR
            Next
        Else
            ' With no eligible code, one condition against an empty value is still added, so oCond
            ' is set before its link is cleared below.
            oCond = oConds.Add()
            oCond.Alias = "Code"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = ""
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
        End If
        ' The last condition ends the chain, so its link is cleared. Only CFL_CraftCode
        ' receives these conditions.
        oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE
        oCFL = oForm.ChooseFromLists.Item("CFL_CraftCode")
        oCFL.SetConditions(oConds)

    End Sub

    ''' <summary>
    ''' Removes trailing data source rows whose sKeyCode equals sKeyValue, keeping at least one,
    ''' then makes sure the matrix ends with one blank row. Example: keys A, '', '' lose both
    ''' blanks, and because A is not blank a record is inserted, giving A, ''. Keys '', '' stop at
    ''' one row and get no insert.
    ''' </summary>
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Object = "", Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        Dim oDBSource As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        oDBSource = oForm.DataSources.DBDataSources.Item(DBSName)
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        ' Flushes first so the trim works on what the user typed rather than on stale data source
        ' values.
        oMatrix.FlushToDataSource()

        If oDBSource.Size > 1 Then
            Do
                If oDBSource.GetValue(sKeyCode, oDBSource.Size - 1) = sKeyValue Then
                    oDBSource.RemoveRecord(oDBSource.Size - 1)
                End If
            Loop Until oDBSource.Size = 1 Or oDBSource.GetValue(sKeyCode, oDBSource.Size - 1) <> sKeyValue
        End If
        oMatrix.LoadFromDataSource()

        ' An empty matrix gets a UI row, which is then flushed so the data source holds it too.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        Else
            If oDBSource.GetValue(sKeyCode, oDBSource.Size - 1) <> "" Then
                oDBSource.InsertRecord(oDBSource.Size)
            End If
        End If
        oMatrix.LoadFromDataSource()
        ' Any change here marks a loaded record as modified; add mode stays as it is.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If
    End Sub

    ''' <summary>
    ''' Runs on the STA thread started by the picture button. It reads the default folder again,
    ''' creates a minimized, zero-size, top-most window and shows a file dialog. On OK, the full
    ''' path goes into the ImageTT picture and the bare file name into ImageName. The Finally always
    ''' unfreezes the form and disposes the dialog and the window.
    ''' </summary>
    Private Sub Import_add()
        Dim fd As New System.Windows.Forms.OpenFileDialog
        Dim newForm As New System.Windows.Forms.Form
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm

        oForm.Freeze(True)
        Dim sSql As String
        Dim RecordSet As System.Data.DataRow()
        sSql = " select isnull(Name,'') from [@SJ_MMSSCT] Where Code = 'SCT001'  "
        RecordSet = PublicFun.Get_DataRow(sSql, GlobalObject.Connection, "")
        Try
            With newForm
                .TopMost = True
                .Height = 0
                .Width = 0
                .Left = 0
                .Top = 0
                .WindowState = System.Windows.Forms.FormWindowState.Minimized
                .Visible = True
            End With

            With fd
                ' The caller starts this thread only when the SCT001 row has a non-empty value.
                ' Any exception here is caught silently and the form stays unchanged.
                .InitialDirectory = Trim(RecordSet(0)(0))
                .Filter = "DLL Files (*.*)|*.*"
                .FilterIndex = 2
                .RestoreDirectory = True
            End With
            If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim strFilePath As String = fd.FileName '文件路径
                Dim strFileName As String = fd.SafeFileName '文件名
                oForm.Items.Item("ImageTT").Specific.Picture = strFilePath
                oForm.Items.Item("ImageName").Specific.string = strFileName
            End If
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
            fd.Dispose()
            newForm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the stored picture path with the program registered for its file type. A path that no
    ''' longer exists gives a status message and cancels the double-click.
    ''' </summary>
    Private Sub Image_Load(ByVal oImageTT As String, ByRef BubbleEvent As Boolean)
        If System.IO.File.Exists(oImageTT) Then
            System.Diagnostics.Process.Start(oImageTT)
        Else
            GlobalObject.SboApplication.SetStatusBarMessage("当前文件已经移动或删除!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            BubbleEvent = False
        End If
    End Sub
End Class
End Namespace
