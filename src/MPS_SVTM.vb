' Drives an SAP Business One user form whose header holds a production team code and whose matrix
' "Mat1" is bound to the data source @SJ_MMSTIMI1. MenuEvent_FormCreate builds the form from an
' embedded XML resource and, depending on the user's rights, either opens it in add mode through
' Set_FormData or limits it to viewing and finding. ItemEvent checks the team code before a save,
' copies Choose From List picks into the header and matrix, fills dates on a double-click and
' resets the form after a successful add. MenuEvent sends the standard add, find, navigation and
' row menus to private handlers that keep the matrix and its data source in step.
Imports System.Xml
Namespace MMS
Public Class MPS_SVTM : Inherits BaseForm

    Dim sTable As String = ""
    Dim sCol As String = ""
    Public Shared sCardCode As String
    ''' <summary>
    ''' Handles every item event for the form; the whole body is wrapped in a Try, so an unexpected
    ''' exception is shown as a status-bar error instead of being raised further.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        'MODULE
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            ' When the module map records another form for this UID, the event is cancelled and
            ' that form is brought to the front; there is no exit, so the handling below still
            ' runs.
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        'MODULE
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        ' Before button "1" acts in add or update mode, WL_XL is clicked first so
                        ' focus leaves the field being edited before the team code is checked.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            ' An empty team code shows a status-bar error and sets BubbleEvent to
                            ' False, so the add or update does not go ahead.
                            If oForm.Items.Item("TeamCode").Specific.string = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("生产班组代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                    Else
                        ' After a click, the tab items F1 and F2 switch the visible pane;
                        ' Set_FormData relies on this by clicking F1 to return to pane 1.
                        If pVal.ItemUID = "F1" Then
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Picks are copied only after the selection completes; each copy has its own
                    ' Try, so a failure on one field leaves that field unchanged without stopping
                    ' the others.
                    If pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        If pVal.ItemUID = "Mat1" Then
                            If (pVal.ColUID = "CardCode") Then
                                Try
                                    oMatrix.Columns.Item("CardCode").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                Catch ex As Exception

                                End Try

                            ElseIf (pVal.ColUID = "ItemCode") Then
                                Try
                                    ' Choosing an item fills its code, its name and its
                                    ' U_BluePrintCode value into ImplDoc on the same row.
                                    oMatrix.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("ImplDoc").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_BluePrintCode", 0)
                                Catch ex As Exception

                                End Try
                            ElseIf (pVal.ColUID = "EmpID") Then
                                Try
                                    oMatrix.Columns.Item("EmpID").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' ProUser joins lastName and firstName with no separator, so
                                    ' last name "A" and first name "B" give "AB".
                                    oMatrix.Columns.Item("ProUser").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0) & PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "firstName", 0)

                                Catch ex As Exception

                                End Try
                            End If
                        ElseIf pVal.ItemUID = "TeamCode" Then
                            Try
                                ' The header team code and name are trimmed; TeamCode and
                                ' BTeamCode both read the Code and Name columns of the chosen
                                ' record.
                                oForm.Items.Item("TeamCode").Specific.String = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("TeamName").Specific.String = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                            Catch ex As Exception

                            End Try
                        ElseIf pVal.ItemUID = "BTeamCode" Then
                            Try
                                oForm.Items.Item("BTeamCode").Specific.String = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items.Item("BTeamName").Specific.String = Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' After a resize, RECT is stretched to frame Mat1 with 5 units of margin
                        ' to the right and 10 below; e.g. RECT left 10, Mat1 left 20 and width 300
                        ' give a width of 20-10+300+5=315.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    ' Double-clicking a FromDate or EndDate cell stamps today's date as yyyyMMdd
                    ' and flushes the matrix so the data source holds it; the form is frozen
                    ' during the write and unfrozen in Finally even if the write fails.
                    If pVal.ItemUID = "Mat1" Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        If pVal.ColUID = "FromDate" Then
                            If pVal.BeforeAction = False Then
                                Try
                                    oForm.Freeze(True)
                                    oMatrix = oForm.Items.Item("Mat1").Specific
                                    oMatrix.Columns.Item("FromDate").Cells.Item(pVal.Row).Specific.String = Now.Date.ToString("yyyyMMdd")
                                    oMatrix.FlushToDataSource()
                                Catch ex As Exception
                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        ElseIf pVal.ColUID = "EndDate" Then
                            If pVal.BeforeAction = False Then
                                Try
                                    oForm.Freeze(True)
                                    oMatrix = oForm.Items.Item("Mat1").Specific
                                    oMatrix.Columns.Item("EndDate").Cells.Item(pVal.Row).Specific.String = Now.Date.ToString("yyyyMMdd")
                                    oMatrix.FlushToDataSource()
                                Catch ex As Exception
                                Finally
                                    oForm.Freeze(False)
                                End Try
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Once button "1" has pressed successfully in add mode, the form is reset to a
                    ' fresh add-mode entry; any error during the reset is ignored.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Try
                            Set_FormData(oForm)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Routes the standard menu UIDs: 1282 add, 1281 find, 1292 add row, 1293 delete row and
        ' 1288 to 1291 record navigation; other menus are ignored.
        If pVal.MenuUID = "1282" Then
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then
            Menu_AddRow(pVal)
        ElseIf pVal.MenuUID = "1293" Then
            Menu_DelRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            Menu_Navigate(pVal)
        End If
    End Sub

    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm()
        ' Add and Find are re-enabled both before and after navigation, while the new matrix row
        ' is added only after the record has loaded.
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then
            PublicClass.PublicFun.Menu_Add_MatrixNewRow("Mat1", oForm)
        End If
    End Sub
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm()
            ' In find mode Add stays available and Find is disabled while the search is open.
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub

    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            ' After the Add menu acts, the active form is reset into a blank add-mode document.
            Set_FormData(oForm)
        End If
    End Sub
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            Dim oMatrix As SAPbouiCOM.Matrix
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            oMatrix = oForm.Items.Item("Mat1").Specific
            ' A row is appended only when the matrix already shows at least one row; CardCode is
            ' the key column passed to the helper.
            If oMatrix.VisualRowCount > 0 Then
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMSTIMI1", "Mat1", oForm, "CardCode", "")
            End If
        End If
    End Sub

    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        If pVal.BeforeAction = True Then '如果在删除行前
            ' The user must confirm first; declining sets BubbleEvent to False, so the row stays.
            If PublicClass.PublicFun.Set_MsgBox(GlobalObject.SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
            Else
                BubbleEvent = False
            End If
        Else '如果 在删除行后 
            ' No key value is passed, so Menu_Del_MatRow strips trailing records whose U_CardCode
            ' is empty and then restores one blank row.
            Menu_Del_MatRow("@SJ_MMSTIMI1", "Mat1", oForm, "U_CardCode") '删除Matrix的行
        End If
    End Sub
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then '窗体事前
            Dim oForm As SAPbouiCOM.Form
            Dim p_oXmlDoc As New Xml.XmlDocument
            '加载窗体时用
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
            ' Super users, and users whose right for MPS_SVTM is "F", get all modes and a fresh
            ' add-mode document; everyone else gets the form in OK mode limited to view and find.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_SVTM", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes is a flag set, so adding afm_Find to afm_View allows both
                    ' modes.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The form is shown on every path, including the restricted one where Set_FormData is
            ' not called.
            oForm.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Puts the form into a blank add state; freezing stops the screen from redrawing between the
    ''' steps.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        ' Add is disabled because the form is already in add mode.
        oForm.EnableMenu("1282", False)
        PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.sSysUserName, "WL_XL") '设置人员工号
        PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
        ' Day 0 of next month is the last day of the current month, so a 30-day month yields day
        ' 30; in December, month 13 rolls into the next year's January, whose day 0 is December
        ' 31.
        oForm.Items.Item("DueDate").Specific.String = DateSerial(Now.Year, Month(Now) + 1, 0).ToString("yyyyMMdd")
        ' Clicking F1 runs the pane switch in ItemEvent, which returns the form to pane 1.
        oForm.Items.Item("F1").Click()
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MMSTIMI1", "Mat1", oForm)
        oForm.Freeze(False)
        oForm.Visible = True
    End Sub

    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As String = "", Optional ByVal sKeyCode2 As String = "", Optional ByVal sKeyValue2 As String = "")
        Dim oDBs As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        oDBs = oForm.DataSources.DBDataSources.Item(DBSName)
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        ' Flushing first makes the data source match the matrix after the row was removed,
        ' including any unsaved edits.
        oMatrix.FlushToDataSource()
        '确定删除的行数据
        If oDBs.Size > 1 Then
            Do
                If oDBs.GetValue(sKeyCode, oDBs.Size - 1) = sKeyValue Then
                    oDBs.RemoveRecord(oDBs.Size - 1)
                End If
            Loop Until oDBs.Size = 1 Or oDBs.GetValue(sKeyCode, oDBs.Size - 1) <> sKeyValue
        End If
        oMatrix.LoadFromDataSource()
        ' An empty matrix gets one row, which is flushed so the data source has a matching record.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        Else
            ' Otherwise a blank record is appended only if the last one has a key, so the matrix
            ' ends with one empty row; e.g. A, B becomes A, B, empty, while a single empty record
            ' is left as it is.
            If oDBs.GetValue(sKeyCode, oDBs.Size - 1) <> "" Then
                oDBs.InsertRecord(oDBs.Size)
            End If
        End If
        ' Reloading makes the appended record appear as a matrix row.
        oMatrix.LoadFromDataSource()
        ' Outside add mode the deletion changes a saved record, so the form switches to update
        ' mode to allow saving it.
        If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If
    End Sub

End Class
End Namespace
