' Drives a document form whose header is @SJ_CRBA and whose matrix Mat1 holds batch lines from
' @SJ_CRBA1. MenuEvent_FormCreate builds the form from an embedded XML resource and sets its modes
' from the user's rights. Set_FormData fills defaults on creation for editing users and after any
' data event that leaves the form in add mode. While editing, a blank row is kept at the end of
' Mat1, a save with one empty line is refused, and "CreBNum" numbers every line from the day's
' highest batch.
Imports System.Xml
Imports System.Reflection
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace RENVATEC
Public Class SJ_CRBA
    Inherits BaseForm

    Private sItemID As String = ""

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As Form '事件窗体Form
        oForm = SboApplication.Forms.Item(FormUID)
        ' While Form_ModuleHas lists a child form for this form, the event is cancelled and the
        ' child is brought forward.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            '弹出窗体
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Dim oMat As Matrix
            Dim sSQL As String
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    oMat = oForm.Items.Item("Mat1").Specific
                    If pVal.Before_Action = False Then
                        Dim t As Integer = oMat.VisualRowCount
                        ' A row is added only when the user leaves a non-empty Batch cell on the
                        ' last visible row, which keeps a blank row at the end of the matrix.
                        If pVal.ColUID = "Batch" And pVal.ItemUID = "Mat1" And pVal.Row = oMat.VisualRowCount Then
                            If oMat.Columns.Item("Batch").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Menu_Add_MatrixRow("@SJ_CRBA1", "Mat1", oForm, "Batch", "")
                            End If

                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Before item "1" acts in add or update mode, Menu_Del_MatErrRow runs on
                        ' Mat1 with U_Batch; a single remaining line with an empty Batch then
                        ' cancels the save, and the freeze is released on both paths.
                        If pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            Menu_Del_MatErrRow("Mat1", "@SJ_CRBA1", oForm, "U_Batch", "", "", "")
                            oMat = oForm.Items.Item("Mat1").Specific
                            '防止添加空行数据
                            If oMat.VisualRowCount = 1 And oMat.Columns.Item("Batch").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If
                    Else '批量生成批次号
                        If pVal.BeforeAction = False Then
                            If pVal.ItemUID = "CreBNum" Then
                                ' The mode is recorded at click time because writing the cells can
                                ' change it.
                                Dim AddUpdate As String = ""
                                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                                    AddUpdate = "Add"
                                End If
                                oForm.Freeze(True)
                                Try
                                    Try
                                        ' Style 112 gives yyyymmdd, so a batch is that date plus
                                        ' three digits. Num is the last three digits of today's
                                        ' highest batch as a number plus 1000. With no match the
                                        ' aggregate still returns one row with Num 1000. Lines
                                        ' with this form's U_ChkPDoc are left out, so renumbering
                                        ' a document ignores its own earlier batches.
                                        sSQL = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(t1.U_Batch),3),0)+1000 Num 
                                from [@SJ_CRBA] t0 left join [@SJ_CRBA1] t1 on t0.DocEntry=t1.DocEntry 
                                where left(t1.U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                and U_ChkPDoc <> '" & SqlText(oForm.Items.Item("ChkPDoc").Specific.string) & "'"
                                        GlobalObject.RecordSet = Get_DataRow(sSQL, Connection, "")
                                        oMat = oForm.Items.Item("Mat1").Specific
                                        If GlobalObject.RecordSet.Length > 0 Then
                                            Dim iCount As Integer = GlobalObject.RecordSet(0).Item("Num")
                                            ' A highest batch ending 007 gives Num 1007, so rows
                                            ' 1, 2, 3 get 008, 009, 010; the added 1000 makes
                                            ' Right keep leading zeros, and from a count of 2000
                                            ' the digits restart at 000.
                                            For i As Integer = 1 To oMat.VisualRowCount
                                                iCount = iCount + 1
                                                oMat.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(iCount, 3)
                                            Next
                                        ElseIf GlobalObject.RecordSet.Length = 0 Then
                                            ' This branch counts from 1001 and reads the date
                                            ' again for every row.
                                            Dim j As Integer = 1000
                                            For i As Integer = 1 To oMat.VisualRowCount
                                                j = j + 1
                                                sSQL = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                                GlobalObject.RecordSet = Get_DataRow(sSQL, Connection, "")
                                                oMat.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(j, 3)
                                            Next
                                        End If
                                        ' A form not in add mode at click time is saved at once
                                        ' through item "1" if it is now in update mode; a new form
                                        ' is left for the user to add.
                                        If AddUpdate <> "Add" Then
                                            If oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                                                oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' A failure is reported, and the form keeps its mode so
                                        ' unsaved edits stay visible.
                                        SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
                                    End Try
                                Finally
                                    oForm.Freeze(False)
                                End Try

                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' After a successful add through item "1", the form is closed.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess Then
                        If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                            oForm.Close()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    '释放窗体ID数组
                    If pVal.BeforeAction = True Then
                        ' Form_ModuleHas is keyed by the UID held in Module_FormModuleHas, so that
                        ' entry is removed first.
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As Form
        oForm = SboApplication.Forms.ActiveForm
        Dim oDBDS_H As DBDataSource
        Dim oMat As Matrix
        oMat = oForm.Items.Item("Mat1").Specific
        ' Menu 1292 appends a Mat1 row with the same helper the lost-focus handler uses.
        If pVal.MenuUID = "1292" Then
            oForm = SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("@SJ_CRBA1", "Mat1", oForm, "Batch", "")
        End If
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim doc As XmlDocument = New XmlDocument()
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            ' The form is created before the menu action from the resource named docFormXml, using
            ' FormCount.
            oForm = FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            '创建窗体
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("SJ_CRBA", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If
    End Sub

    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As Form
        oForm = SboApplication.Forms.ActiveForm
        ' Layouts are keyed to the DocNum text of the active form.
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub

    ''' <summary>
    ''' Switches to add mode, writes the date from Get_NowDate and the company user name into U_Date
    ''' and U_User, and resets Mat1 through Menu_Add_MatrixRest, all while the form is frozen.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As Form)
        Dim oMat As Matrix
        oMat = oForm.Items.Item("Mat1").Specific
        Dim sDate, sUser, sSql As String
        sDate = Get_NowDate(Connection)
        sUser = SboApplication.Company.UserName
        Dim sItem As String
        sItem = ""
        oForm.Freeze(True)
        oForm.Mode = BoFormMode.fm_ADD_MODE
        Set_ItemValue_DBS("U_Date", oForm, sDate, "@SJ_CRBA", "WL_XL")
        Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_CRBA", "WL_XL")

        Menu_Add_MatrixRest("@SJ_CRBA1", "Mat1", oForm)

        oMat.AutoResizeColumns()
        oForm.Freeze(False)

    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Only the after-action pass is handled, and BubbleEvent is never set here.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMat As Matrix
            oMat = oForm.Items.Item("Mat1").Specific
            Dim oDBDs As SAPbouiCOM.DBDataSource
            oDBDs = oForm.DataSources.DBDataSources.Item("@SJ_CRBA")
            Try
                oForm.Freeze(True)
                ' Runs after the load or add finishes. Add mode refills the defaults. OK mode
                ' enables menus 1282 and 1281. Errors are reported, and the freeze is always
                ' released.
                oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                If oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    '添加模式
                    Set_FormData(oForm)
                ElseIf oForm.Mode = BoFormMode.fm_OK_MODE Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                End If
            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value fits inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
End Namespace
