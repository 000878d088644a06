' Drives a SAP Business One form whose header is stored in @SJ_REBA and whose lines are stored in
' @SJ_REBA1, shown in matrix Mat1. MenuEvent_FormCreate builds the form from an embedded XML
' resource and, depending on the user's rights, fills in defaults through Set_FormData. ItemEvent
' keeps a blank entry row at the end of the matrix, removes rows with no batch before saving, and
' generates batch numbers from today's date plus a three-digit sequence. FormDataEvent resets or
' unlocks the form after data operations. The handlers share GlobalObject state: the application,
' the database connection, a RecordSet slot, and two dictionaries that link parent and child form
' UIDs.
Imports System.Reflection
Imports System.Xml
Imports PublicClass
Namespace MMS
Public Class SJ_REBA : Inherits BaseForm
    ''SBO_Application 事件
#Region "Application Event"
    Dim sItemID As String = ""
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat, oMat2 As SAPbouiCOM.Matrix
        Dim SQLstring As String
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        ' When this form has a child window registered, the event is cancelled and the child is
        ' brought to the front, but the handling below still runs.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then '子窗口优先置于最前
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS '13
                    ' Mat1 is fetched on every lost-focus event on the form, so the form must
                    ' always contain that item.
                    oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                    If pVal.Before_Action = False Then
                        Dim n As Integer = oMat.VisualRowCount
                        ' Leaving a non-empty Batch cell on the last visible row appends a new
                        ' empty row, so there is always a blank row for the next entry.
                        If pVal.ColUID = "Batch" And pVal.ItemUID = "Mat1" And pVal.Row = oMat.VisualRowCount Then
                            If oMat.Columns.Item("Batch").Cells.Item(pVal.Row).Specific.string <> "" Then
                                PublicFun.Menu_Add_MatrixRow("@SJ_REBA1", "Mat1", oForm, "Batch", "")
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            'sample  PublicFun.Menu_Del_MatErrRow("Matrix名称", "@SJ表名", oForm, "不可為空的列", "", "", "")
                            oForm.Freeze(True)
                            ' Before an add or update is saved, rows whose U_Batch is empty are
                            ' deleted from the matrix.
                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_REBA1", oForm, "U_Batch", "", "", "")
                            oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                            ' After that cleanup, a single remaining row with an empty batch means
                            ' the document has no data, so the save is cancelled.
                            If (oMat.VisualRowCount = 1 And oMat.Columns.Item("Batch").Cells.Item(1).Specific.string = "") Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If

                    Else
                        If pVal.BeforeAction = False Then
                            If pVal.ItemUID = "CreBNum" Then
                                Dim sMode As String = ""

                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    sMode = "Add"
                                End If
                                oForm.Freeze(True)
                                Try
                                    ' The query takes today's date as yyyymmdd (style 112) and
                                    ' looks for the highest U_Batch starting with it on other
                                    ' documents, excluding the current ChkPDoc. It returns the
                                    ' last three characters plus 1000. If no batch exists, max is
                                    ' null, so Isnull yields 0 and Num is 1000. Apostrophes in
                                    ' ChkPDoc are doubled so the value stays inside its quoted
                                    ' literal.
                                    SQLstring = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(U_Batch),3),0)+1000 Num 
                                from [@SJ_REBA1] t0 left join [@SJ_REBA] t1 on t0.DocEntry=t1.DocEntry 
                                where left(U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                and U_ChkPDoc <> '" & Replace(CStr(oForm.Items.Item("ChkPDoc").Specific.string), "'", "''") & "'"
                                    GlobalObject.RecordSet = PublicFun.Get_DataRow(SQLstring, GlobalObject.Connection, "")
                                    oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
                                    ' Because the query aggregates without GROUP BY, it normally
                                    ' returns exactly one row and this branch is taken.
                                    If (GlobalObject.RecordSet.Length > 0) Then
                                        Dim Num As Integer
                                        Num = GlobalObject.RecordSet(0).Item("Num")
                                        ' Num is incremented for every visible row, including rows
                                        ' whose quantity is zero and which are skipped, so skipped
                                        ' rows still use up a sequence number. Example: if today's
                                        ' highest suffix is 007, Num starts at 1007. Row 1 then
                                        ' gets today's date followed by Right(1008, 3), which is
                                        ' "008".
                                        For i As Integer = 1 To oMat.VisualRowCount
                                            Num = Num + 1
                                            If oMat.Columns.Item("Qty").Cells.Item(i).Specific.String <> 0 Then
                                                ' Only the last three digits of Num are appended,
                                                ' which keeps the suffix at a fixed width of three
                                                ' characters.
                                                oMat.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(Num, 3)
                                            End If
                                        Next
                                    ElseIf (GlobalObject.RecordSet.Length = 0) Then
                                        ' This is the fallback when the query returns no row.
                                        ' Numbering starts from 1000, so the first suffix is
                                        ' "001", and today's date is re-queried for each row.
                                        Dim Num As Integer = 1000
                                        For i As Integer = 1 To oMat.VisualRowCount
                                            Num = Num + 1
                                            SQLstring = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                            GlobalObject.RecordSet = PublicFun.Get_DataRow(SQLstring, GlobalObject.Connection, "")
                                            If oMat.Columns.Item("Qty").Cells.Item(i).Specific.String <> 0 Then
                                                oMat.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(Num, 3)
                                            End If
                                        Next
                                    End If


                                    ' For an existing document edited into update mode, the save
                                    ' button is clicked automatically so the generated batches are
                                    ' stored. In add mode, the user saves the document themselves.
                                    If sMode <> "Add" Then
                                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' On failure the form keeps its mode, so unsaved edits stay
                                    ' visible.
                                    GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                Finally
                                    oForm.Freeze(False)
                                End Try

                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Once an add succeeds, the form is closed instead of staying open for another
                    ' entry.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess Then
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            oForm.Close()
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    If pVal.BeforeAction Then
                        ' Both directions of the parent/child link are removed, so the parent no
                        ' longer redirects its events to a form that is closing.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST

            End Select
        Catch ex As Exception
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDS_PH As SAPbouiCOM.DBDataSource
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        ' The active form must contain Mat1 for every menu event that reaches this handler.
        oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
        ' The add-row menu appends a new blank line in the same way as the lost-focus logic does.
        If pVal.MenuUID = "1292" Then '加入行
            oForm = GlobalObject.SboApplication.Forms.ActiveForm
            PublicFun.Menu_Add_MatrixRow("@SJ_REBA1", "Mat1", oForm, "Batch", "")

        End If
    End Sub
    Public Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As XmlDocument
        oXmlDoc = New XmlDocument
        ' The form is created only in the before-action phase, using the embedded resource stream
        ' named by docFormXml.
        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '判斷用戶類型(管理員,普通用户);
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                ' A non-superuser with right "F" can use every mode and starts with defaults. Any
                ' other right opens the form in OK mode with a view-only set of supported modes.
                If PublicFun.Get_FormRight("SJ_REBA", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
                Set_FormData(oForm)
                '帶入默認值(可以是語言(取得UserName), 倉庫(查詢用戶倉庫權限)欄位等)
                Set_FormData(oForm)
            End If
            oForm.Visible = True
        End If

    End Sub
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.ActiveForm
        ' The layout key is the document number, which ties printed layouts to this document.
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub

#End Region
    ''' <summary>
    ''' Puts the form into add mode with a blank matrix, the date from the database, the current
    ''' user and report type A101, all set inside a freeze/unfreeze pair.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMat As SAPbouiCOM.Matrix
        Dim dDate As String
        Dim sUser As String
        Dim SqlStr As String
        Dim RecSet() As DataRow
        Dim sCard As String
        oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
        '默認值 
        dDate = PublicFun.Get_NowDate(GlobalObject.Connection)
        sUser = GlobalObject.SboApplication.Company.UserName
        sCard = ""
        oForm.Freeze(True)
        '初始化報表ID
        oForm.ReportType = "A101"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        PublicFun.Set_ItemValue_DBS("U_Date", oForm, dDate, "@SJ_REBA", "WL_XL")
        PublicFun.Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_REBA", "WL_XL")
        PublicFun.Menu_Add_MatrixRest("@SJ_REBA1", "Mat1", oForm)
        oMat.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Runs only after a data operation has completed.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim oDS As SAPbouiCOM.DBDataSource
        Dim SQLstring As String
        Dim RecordSet As DataRow()
        If BusinessObjectInfo.BeforeAction = False Then
            oForm = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMat = CType(oForm.Items.Item("Mat1").Specific, SAPbouiCOM.Matrix)
            oDS = oForm.DataSources.DBDataSources.Item("@SJ_REBA")
            Try
                oForm.Freeze(True)
                ' Clicking WL_XL moves focus onto that item before the form is changed.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                ' If the form is back in add mode after a successful add, the defaults and the
                ' blank matrix are restored. If it is in OK mode after a record loads, two menus
                ' are enabled again.
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)

                ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.EnableMenu("1282", True)
                    oForm.EnableMenu("1281", True)
                End If

            Catch ex As Exception
                GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                ' The form is unfrozen in Finally, so an exception cannot leave it frozen.
                oForm.Freeze(False)
            End Try
        End If
        '數據事件实现

    End Sub

End Class
End Namespace
