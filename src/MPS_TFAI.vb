' Runs an SAP Business One form that edits an inspection document: a header bound to @SJ_MMSTFAI
' and a detail matrix Mat1 bound to @SJ_MMSTFAI1. MenuEvent_FormCreate builds the form from an
' embedded XML resource, applies user rights and fills default values through Set_FormData.
' ItemEvent then handles resizing, tab switching, choose-from-list picks that fill detail rows,
' and a DownLoad button that copies work-order fields from @SJ_MMSDSPH into the header. MenuEvent
' sends the standard add, find, add-row and delete-row menus to helpers. Detail edits follow one
' pattern: the matrix is flushed to its data source, the data source is changed, and the matrix is
' reloaded, with one blank trailing row kept for new entry.
Imports System.IO
Imports System.Xml
Namespace MMS
Public Class MPS_TFAI
    Inherits BaseForm
    Public Shared sProCode As String
    Public Sub New()

    End Sub
    '自定义事件
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Runs on form data events. In add mode it leaves the matrix with one empty row. On any
        ' other mode it locks the header inputs and the matrix, so a loaded document is shown
        ' read-only. Errors are swallowed, and Finally always unfreezes the form.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oMat1 As SAPbouiCOM.Matrix
        oMat1 = oForm.Items.Item("Mat1").Specific
        Try
            oForm.Freeze(True)
            ' Moves focus to WL_XL first, because the SAP UI cannot disable an item that holds
            ' focus, and PlSumNo, Remark or Mat1 may hold it.
            oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then   '添加
                With oMat1
                    .Clear()
                    .AddRow(1)
                End With
            Else
                oForm.Items.Item("PlSumNo").Enabled = False
                oForm.Items.Item("PlSumTime").Enabled = False
                oForm.Items.Item("Remark").Enabled = False
                oForm.Items.Item("Mat1").Enabled = False
            End If
        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    '项目事件
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Dispatches item events by type. Any exception is caught at the end and shown on the
        ' status bar instead of propagating to the UI event loop.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If pVal.BeforeAction = False And oForm.Visible = True Then
                        ' Stretches the RECT frame so it ends 5 px past the matrix's right edge
                        ' and 10 px below its bottom. For example, RECT.Left 10, Mat1.Left 20 and
                        ' Mat1.Width 500 give a width of 20 - 10 + 500 + 5 = 515, so the right
                        ' edge is at 525 against the matrix edge at 520.
                        oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat1").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat1").Width + 5
                        oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat1").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat1").Height + 10
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    ' CObj makes the access late-bound, so SelectedObjects can be read from the
                    ' choose-from-list event. It is Nothing when the user closes the list without
                    ' choosing, which the check below relies on.
                    Dim oDT As SAPbouiCOM.DataTable = CObj(pVal).SelectedObjects
                    Dim oDBDSDetail1 As SAPbouiCOM.DBDataSource
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Mat1" Then
                            If pVal.ColUID = "InspeCode" Then
                                If oDT Is Nothing = False Then
                                    oDBDSDetail1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSTFAI1")
                                    ' Flushes the matrix first, so values typed into other rows
                                    ' are kept when LoadFromDataSource later rewrites the whole
                                    ' grid from the data source.
                                    oMat1.FlushToDataSource()
                                    Try
                                        ' pVal.Row is the 1-based matrix row and the data source
                                        ' offset is 0-based, hence Row - 1. Each field has its own
                                        ' Try so that a missing column in the picked record does
                                        ' not stop the remaining fields.
                                        oDBDSDetail1.SetValue("U_InspeCode", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDBDSDetail1.SetValue("U_InspeName", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDBDSDetail1.SetValue("U_InspeType", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDBDSDetail1.SetValue("U_FieldType", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        oDBDSDetail1.SetValue("U_SubRemark", pVal.Row - 1, PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0))
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' If the last record now has a code, a blank record is
                                        ' appended, so the user always has an empty row to pick
                                        ' into next. For example, picking on row 3 of 3 filled
                                        ' rows inserts record index 3, and the matrix then shows 4
                                        ' rows.
                                        If Trim(oDBDSDetail1.GetValue("U_InspeCode", oDBDSDetail1.Size - 1)) <> "" Then
                                            oDBDSDetail1.InsertRecord(oDBDSDetail1.Size)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    oMat1.LoadFromDataSource()
                                    ' Reloading the matrix drops the cell focus, so the picked
                                    ' row's InspeCode cell is clicked again to put the cursor back
                                    ' where the user was.
                                    oMat1.Columns.Item("InspeCode").Cells.Item(pVal.Row).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            End If
                        ElseIf pVal.ItemUID = "ChkUser" Then
                            Try
                                ' Copies only the chosen user's lastName into ChkUser. Failures
                                ' are ignored and leave the field unchanged.
                                oForm.Items.Item("ChkUser").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "lastName", 0)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' Folder items F1–F3 switch the visible pane after the click has been
                    ' processed. Items on the form are shown according to their pane level.
                    If pVal.ItemUID = "F1" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 1
                    ElseIf pVal.ItemUID = "F2" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 2
                    ElseIf pVal.ItemUID = "F3" And pVal.BeforeAction = False Then
                        oForm.PaneLevel = 3
                    ElseIf pVal.ItemUID = "DownLoad" Then
                        ' In the before phase, a blank SGDoc cancels the click through BubbleEvent
                        ' = False, so the after-phase load never runs without an order number.
                        If pVal.BeforeAction = True Then
                            If Trim(oForm.Items.Item("SGDoc").Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("请选择需要首检的施工单号！", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Else
                            Dim oDBDSHeader As SAPbouiCOM.DBDataSource
                            Dim oDBDSDetail1 As SAPbouiCOM.DBDataSource
                            Dim oMat1 As SAPbouiCOM.Matrix
                            Dim strSQL As String
                            oDBDSHeader = oForm.DataSources.DBDataSources.Item("@SJ_MMSTFAI")
                            oDBDSDetail1 = oForm.DataSources.DBDataSources.Item("@SJ_MMSTFAI1")
                            oMat1 = oForm.Items.Item("Mat1").Specific
                            ' Val turns the SGDoc text into a number before it is joined into the
                            ' query: "12abc" becomes 12, and text without leading digits becomes
                            ' 0. ISNULL gives every column a default, so SetValue below never
                            ' receives a DB null.
                            strSQL = " SELECT  DocEntry 施工单号, 
		                                    ISNULL(U_SalesDoc,'') 销售订单号, 
		                                    ISNULL(U_SalesLine,'') 销售行号, 
		                                    ISNULL(U_WODoc,'') 生产订单, 
		                                    ISNULL(U_DocType,'') 工单类型, 
		                                    ISNULL(U_ItemCode,'') 物料代码, 
		                                    ISNULL(U_ItemName,'') 物料描述, 
		                                    ISNULL(U_RTCode,'') 工艺代码, 
		                                    ISNULL(U_RTName,'') 工艺描述, 
		                                    ISNULL(U_OPCode,'') 工序代码, 
		                                    ISNULL(U_OPName,'') 工序描述, 
		                                    ISNULL(U_OPDesc,'') 工序内容, 
		                                    ISNULL(U_SQty,0) 加工数量, 
		                                    ISNULL(U_Shift,'') 班组代码, 
		                                    ISNULL(U_TeamName,'') 班组名称, 
		                                    ISNULL(U_WcRes,'') 资源代码, 
		                                    ISNULL(U_DeptCode,'') 车间代码, 
		                                    ISNULL(U_WCenter,'') 工作中心, 
		                                    ISNULL(U_CardCode,'') 供应商代码, 
		                                    ISNULL(U_CardName,'') 供应商名称,
                                        ISNULL(U_CheckDoc,'') 检验模版单
                                  FROM [@SJ_MMSDSPH] WHERE DocEntry = " & Val(Trim(oForm.Items.Item("SGDoc").Specific.string)) & ""
                            Dim DT_Temp() As DataRow
                            DT_Temp = PublicClass.PublicFun.Get_DataRow(strSQL, Connection, "")
                            ' Only the first returned row is used. When nothing matches, the
                            ' header keeps its current values, but the matrix below is still
                            ' reset.
                            If DT_Temp.Length > 0 Then
                                oDBDSHeader.SetValue("U_SalesDoc", 0, DT_Temp(0)("销售订单号"))
                                oDBDSHeader.SetValue("U_SalesLine", 0, DT_Temp(0)("销售行号"))
                                oDBDSHeader.SetValue("U_WODoc", 0, DT_Temp(0)("生产订单"))
                                oDBDSHeader.SetValue("U_DocType", 0, DT_Temp(0)("工单类型"))
                                oDBDSHeader.SetValue("U_ItemCode", 0, DT_Temp(0)("物料代码"))
                                oDBDSHeader.SetValue("U_ItemName", 0, DT_Temp(0)("物料描述"))
                                oDBDSHeader.SetValue("U_RTCode", 0, DT_Temp(0)("工艺代码"))
                                oDBDSHeader.SetValue("U_RTName", 0, DT_Temp(0)("工艺描述"))
                                oDBDSHeader.SetValue("U_OPCode", 0, DT_Temp(0)("工序代码"))
                                oDBDSHeader.SetValue("U_OPName", 0, DT_Temp(0)("工序描述"))
                                oDBDSHeader.SetValue("U_OPDesc", 0, DT_Temp(0)("工序内容"))
                                oDBDSHeader.SetValue("U_ProQty", 0, DT_Temp(0)("加工数量"))
                                ' The check quantity always starts at 1, whatever the processing
                                ' quantity is.
                                oDBDSHeader.SetValue("U_ChkQty", 0, 1)
                                oDBDSHeader.SetValue("U_Shift", 0, DT_Temp(0)("班组代码"))
                                oDBDSHeader.SetValue("U_TeamName", 0, DT_Temp(0)("班组名称"))
                                oDBDSHeader.SetValue("U_WcRes", 0, DT_Temp(0)("资源代码"))
                                oDBDSHeader.SetValue("U_DeptCode", 0, DT_Temp(0)("车间代码"))
                                oDBDSHeader.SetValue("U_WCenter", 0, DT_Temp(0)("工作中心"))
                                oDBDSHeader.SetValue("U_CardCode", 0, DT_Temp(0)("供应商代码"))
                                oDBDSHeader.SetValue("U_CardName", 0, DT_Temp(0)("供应商名称"))
                                oDBDSHeader.SetValue("U_CheckDoc", 0, DT_Temp(0)("检验模版单"))
                            End If
                            ' Clears any previously entered detail rows and leaves a single empty
                            ' row after each download.
                            With oMat1
                                .Clear()
                                .AddRow(1)
                            End With
                        End If

                    End If
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '菜单事件
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Acts only on these four menu IDs; others pass through untouched. Every handler except
        ' Menu_DelRow acts only in the after phase, while Menu_DelRow also uses the before phase
        ' to confirm.
        If pVal.MenuUID = "1282" Then       '添加
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then   '查找
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then    '增加行
            Menu_AddRow(pVal)
        ElseIf pVal.MenuUID = "1293" Then    '删除行
            Menu_DelRow(pVal, BubbleEvent)
        End If
    End Sub
    '查找
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            ' After switching to find, enables the Add menu and disables Find. Menu_Add does the
            ' reverse, so exactly one of the two is offered for the current mode.
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub
    '添加
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.sSysUserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")

            ' Resets the detail matrix and its data source for the new document, after the header
            ' defaults above are set.
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MMSTFAI1", "Mat1", oForm)
            oForm.Freeze(False)
        End If
    End Sub
    '增加行
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            ' Adds a matrix row through the shared helper, passing InspeCode as the column for it
            ' to use.
            PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_MMSTFAI1", "Mat1", oForm, "InspeCode", "")
        End If
    End Sub
    '删除行
    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.BeforeAction = True Then
            ' A negative answer sets BubbleEvent = False, which cancels the system row delete. On
            ' confirmation, the system removes the row and the after phase tidies the data source.
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, GlobalObject.SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
            Else
                BubbleEvent = False
            End If
        Else
            ' Runs after the system has removed the matrix row, so the helper sees the matrix
            ' without it.
            Menu_Del_MatRow("@SJ_MMSTFAI1", "Mat1", oForm, "U_InspeCode")
        End If
    End Sub
    '序列化
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' Supplies the open document's DocEntry text as the layout key, so a print layout is tied
        ' to the record on screen.
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
    '创建窗体
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' Builds the form in the before phase, from the XML resource named by docFormXml, through
        ' the shared helper that also receives the form counter.
        If pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate_AddFields(GlobalObject.SboApplication, _
                   System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", MMS_INIT.sTitleKeyName)
            ' Super users skip this block and keep the form's default modes. Other users get every
            ' mode only when their right for MPS_TFAI is "F"; anyone else is put in OK mode with
            ' view and find allowed.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_TFAI", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The afm_* values are bit flags, so adding afm_Find to afm_View allows both
                    ' modes.
                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else

            End If
            Set_FormData(oForm)
            oForm.Visible = True
        End If
    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim s_Date, s_Time, s_User As String
        Dim oMat1 As SAPbouiCOM.Matrix
        ' Date and time come from the database connection rather than the local clock, so every
        ' client stamps the same server time.
        s_Date = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        s_Time = PublicClass.PublicFun.Get_NowTime(GlobalObject.Connection)
        s_User = GlobalObject.SboApplication.Company.UserName

        oMat1 = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        ' Seeds document date, check date, check time and creating user into the header data
        ' source before the form is shown.
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, s_Date, "@SJ_MMSTFAI", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkDate", oForm, s_Date, "@SJ_MMSTFAI", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_ChkTime", oForm, s_Time, "@SJ_MMSTFAI", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, s_User, "@SJ_MMSTFAI", "WL_XL")
        With oMat1
            .Clear()
            .AddRow(1)
        End With
        ' Clicking F1 selects the first folder, so the form opens on pane 1.
        oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' Opens a fresh instance of a form and looks up one document in it. The form uid from the XML
    ''' gets "_" plus FormCount appended, so instances never clash; for example, uid "X" with
    ''' FormCount 3 becomes "X_3" and FormCount goes to 4 for the caller.
    ''' </summary>
    Private Sub FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As IO.Stream, _
    ByVal sDoc As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocEntry")

        Dim oForm As SAPbouiCOM.Form
        Dim xmlDoc As New XmlDocument()

        Dim XMLstring As String             '创建窗体uid
        Dim srStream As New System.IO.StreamReader(FileStream)
        XMLstring = srStream.ReadToEnd()
        xmlDoc.LoadXml(XMLstring)
        Dim FormTitle As String
        FormTitle = xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText + "_" + CStr(FormCount)
        xmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = FormTitle
        FormCount = FormCount + 1

        SBO_Application.LoadBatchActions(xmlDoc.InnerXml)
        oForm = SBO_Application.Forms.Item(FormTitle)
        oForm.Freeze(True)

        If (Not SBO_Application.Forms.ActiveForm Is Nothing) AndAlso SBO_Application.Forms.ActiveForm.UniqueID = FormTitle Then

        End If
        ' In find mode, the key field is temporarily enabled and filled with sDoc. Clicking button
        ' "1" then runs the search, and the key field is locked again so the loaded record cannot
        ' change its own key.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.string = sDoc
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False

        oForm.Freeze(False)
        oForm.Visible = True
    End Sub
    '删除行或父表中所有行
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Object = "", Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        ' Tidies a detail data source after the matrix has changed: it trims blank trailing
        ' records, then makes sure exactly one empty row is left for entry.
        Dim oDBDetail As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix

        oDBDetail = oForm.DataSources.DBDataSources.Item(DBSName)
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        ' Copies the matrix, which no longer has the deleted row, into the data source, so the
        ' trimming below works on current values.
        oMatrix.FlushToDataSource()
        ' Trailing records whose sKeyCode column equals sKeyValue (blank by default) are removed
        ' from the end until one differs, but at least one record is always kept, so the data
        ' source never ends up empty.
        If oDBDetail.Size > 1 Then
            Do
                If oDBDetail.GetValue(sKeyCode, oDBDetail.Size - 1) = sKeyValue Then
                    oDBDetail.RemoveRecord(oDBDetail.Size - 1)
                End If
            Loop Until oDBDetail.Size = 1 Or oDBDetail.GetValue(sKeyCode, oDBDetail.Size - 1) <> sKeyValue
        End If
        oMatrix.LoadFromDataSource()

        ' An empty matrix gets one row, flushed so the data source has a matching record.
        ' Otherwise, if the last record still has a key, a blank record is appended so a fresh
        ' entry row exists.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow()
            oMatrix.FlushToDataSource()
        ElseIf oDBDetail.GetValue(sKeyCode, oDBDetail.Size - 1) <> "" Then
            oDBDetail.InsertRecord(oDBDetail.Size)
        End If
        oMatrix.LoadFromDataSource()
        ' A deletion in a saved document switches the form to update mode so the change can be
        ' saved. In add mode the form stays in add mode.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If
    End Sub
End Class
End Namespace
