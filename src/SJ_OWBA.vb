' Runs the SJ_OWBA document form of an SAP Business One add-in, whose lines sit in the Mat1 matrix
' bound to @SJ_OWBA1. MenuEvent_FormCreate builds the form from an embedded XML resource and picks
' its modes from the user's rights, then fills defaults through Set_FormData. ItemEvent keeps a
' blank trailing row, removes rows with no quantity before saving, and copies the batch of the
' production order named in PODoc into every row. FormDataEvent runs after a document loads and
' resets defaults or menus. The shared Form_ModuleHas and Module_FormModuleHas dictionaries are
' read on every item event and cleared when the form closes.
Imports System.Xml
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class SJ_OWBA
    Inherits BaseForm

    Dim sItemID As String = ""
#Region "事件"

#Region "ItemEvent-项事件"
    ''' <summary>
    ''' 项事件
    ''' </summary>
    ''' <param name="FormUID">窗体UID</param>
    ''' <param name="pVal">事件信息</param>
    ''' <param name="BubbleEvent">bool</param>
    ''' <remarks></remarks>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.Item(FormUID)


        ' When the form UID is a key in Form_ModuleHas, the event is cancelled and the form mapped
        ' to it is brought forward. The Select below still runs for that event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.Before_Action = False Then
                        '鼠标移动
                        Dim iRowCount As Integer = oMatrix.VisualRowCount

                        ' A row is added only when focus leaves the Batch cell of the last visible
                        ' row and that cell holds text. For example, with 3 rows, leaving a filled
                        ' row 3 Batch cell adds row 4, so one blank row always trails the input.
                        If pVal.ColUID = "Batch" And pVal.ItemUID = "Mat1" Then
                            '判断当前行是否是矩阵的最后一行
                            If pVal.Row = oMatrix.VisualRowCount Then
                                '判断上一行数据是否已经填写
                                If oMatrix.Columns.Item("Batch").Cells.Item(pVal.Row).Specific.string <> "" Then
                                    '自动添加行
                                    PublicFun.Menu_Add_MatrixRow("@SJ_OWBA1", "Mat1", oForm, "Batch", "")
                                End If
                            End If
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK  '6 单击事件
                    If pVal.BeforeAction = True Then '发生之前
                        ' Before Add or Update is pressed, rows whose U_Qty is empty are dropped.
                        ' The save is cancelled when a single row is left and its Qty is blank.
                        ' The freeze is released on both paths.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

                            oForm.Freeze(True)

                            Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
                            Dim vRowCount As Integer = oMatrix.VisualRowCount

                            PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_OWBA1", oForm, "U_Qty", "", "", "")

                            ' The matrix is fetched again after the cleanup so that VisualRowCount
                            ' counts only the remaining rows.
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            If oMatrix.VisualRowCount = 1 And oMatrix.Columns.Item("Qty").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If

                            oForm.Freeze(False)
                        End If
                    Else
                        If pVal.ItemUID = "CreBNum" Then '删除上一行的数量空的行
                            Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
                            ' The mode is captured before any cell changes. Filling cells can move
                            ' the form out of OK mode, and the auto-save below must not fire for a
                            ' document that is still being added.
                            Dim modes As String = ""
                            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                modes = "Add"
                            End If
                            oForm.Freeze(True)
                            Try

                                PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_OWBA1", oForm, "U_Qty", "", "", "")
                                ' Single quotes in PODoc are doubled so the value stays inside the
                                ' SQL string literal. Only the first returned row is used, and its
                                ' Batch is written into every visible row.
                                Dim sql As String = "select isnull(U_Batch,'') Batch from OWOR t0 where DocEntry= '" & Replace(CStr(oForm.Items.Item("PODoc").Specific.string), "'", "''") & "'"
                                RecordSet = PublicFun.Get_DataRow(sql, Connection, "")
                                If RecordSet.Length > 0 Then
                                    oMatrix = oForm.Items.Item("Mat1").Specific
                                    For i As Integer = 1 To oMatrix.VisualRowCount
                                        oMatrix.Columns.Item("Batch").Cells.Item(i).Specific.String = RecordSet(0)("Batch")
                                    Next
                                End If
                                If modes <> "Add" Then
                                    ' The form is saved by clicking item "1" only when it was not
                                    ' in add mode at click time and the fill has left it in update
                                    ' mode.
                                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failed fill or save is reported, and the form keeps its mode
                                ' so unsaved edits stay visible.
                                SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Finally
                                oForm.Freeze(False)
                            End Try

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED   '1 点击事件
                    ' After a successful press of "1" in add mode, the form closes. In other modes
                    ' it stays open.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess Then '发生之后
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then '只有在添加状态 退出
                            oForm.Close()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE '2 关闭窗体
                    If pVal.BeforeAction Then
                        ' Module_FormModuleHas maps this form's UID to a key of Form_ModuleHas.
                        ' Both entries are removed, so the check at the top of ItemEvent stops
                        ' matching once the form is gone.
                        If GlobalObject.Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            GlobalObject.Form_ModuleHas.Remove(GlobalObject.Module_FormModuleHas(pVal.FormUID).ToString)
                            GlobalObject.Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST ' 31 - 用户确认窗口（确认按钮被点击后触发）

            End Select
        Catch ex As Exception
            ' Any exception in the handler is shown in full in the status bar. BubbleEvent keeps
            ' whatever value it had, so the event is not cancelled by the error.
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
#End Region

#Region "MenuEvent    - 菜单事件" '和addIn连管的需要
    '2015-1-14
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' The form comes from the active form because menu events carry no form UID. Mat1 must
        ' therefore exist on whichever form is active.
        Dim oForm As Form = SboApplication.Forms.ActiveForm
        Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific

        If pVal.MenuUID = "1292" Then '添加行
            oForm = SboApplication.Forms.ActiveForm
            PublicFun.Menu_Add_MatrixRow("@SJ_OWBA1", "Mat1", oForm, "Batch", "")
        End If

    End Sub
#End Region

    '2015-1-14  创建新的窗口
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim sXML As String
        Dim oXmlDoc As New XmlDocument

        If pVal.BeforeAction Then '在执行用户界面事件之前发生，BubbleEvent可设置为false，取消事件

            '创建窗口
            '        '注：小写的form是同个目录下的一个form路径，类中已经导入了命名空间，窗口命名按照这个规则
            oForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")

            '  '不是超级用户 但有菜单权限可以操作，则默认都是只读，没有增删改查
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                '按照率的权限生成窗体 目前分为 添加/更新/只读 支持添加为只读
                If PublicFun.Get_FormRight("SJ_OWBA", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 4 + 4
                End If
            Else
                Set_FormData(oForm)
                oForm.SupportedModes = 4 + 4 + 8 '更新，查找，添加
            End If

            oForm.Visible = True
        End If
    End Sub
    '20150128
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As Form = SboApplication.Forms.ActiveForm

        ' The layout key is the DocNum text, so printing targets the document currently shown.
        BOInfo.LayoutKey = oForm.Items.Item("DocNum").Specific.string
    End Sub
    '设置窗体的默认值
    Private Sub Set_FormData(ByVal oForm As Form)
        ' Prepares a blank document: the date comes from the database through Get_NowDate, the
        ' user is the logged-in name, and both are written to @SJ_OWBA together with WL_XL. The
        ' matrix is then reset to its starting rows. Add mode is forced here, so callers get an
        ' add-mode form whatever state it was in.
        Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
        Dim dDate As String = PublicFun.Get_NowDate(Connection)
        Dim dUser As String = SboApplication.Company.UserName

        oForm.Freeze(True)
        ' The report type is set on every default fill so the print layout stays tied to this
        ' form.
        oForm.ReportType = "A101"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

        PublicFun.Set_ItemValue_DBS("U_Date", oForm, dDate, "@SJ_OWBA", "WL_XL")
        PublicFun.Set_ItemValue_DBS("U_User", oForm, dUser, "@SJ_OWBA", "WL_XL")
        PublicFun.Menu_Add_MatrixRest("@SJ_OWBA1", "Mat1", oForm)

        oMatrix.AutoResizeColumns()


        oForm.Freeze(False)
    End Sub
#Region "FormDataEvent-窗体数据加载前后事件"
    ''' <summary>
    '''  关联业务对象事件
    ''' </summary>
    ''' <param name="BusinessObjectInfo"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Only the after-action pass is handled. At that point the loaded data is already in the
        ' data sources.
        If BusinessObjectInfo.BeforeAction = False Then

            Dim oForm As Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMatrix As Matrix = oForm.Items.Item("Mat1").Specific
            Dim DBDataSource As DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_OWBA")

            Try
                oForm.Freeze(True)

                ' After a document loads, add mode gets the defaults again, and OK mode re-enables
                ' the add and find menus. Load errors are shown in the status bar, and the freeze is always
                ' released.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)    '加载矩阵
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Set_FormData(oForm)
                ElseIf oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then

                    oForm.EnableMenu("1282", True)   '添加菜单可用
                    oForm.EnableMenu("1281", True)   '查找菜单可用

                End If

            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                oForm.Freeze(False)
            End Try

        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
