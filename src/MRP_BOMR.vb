' Drives a form with two matrices, Mat2 and Mat3, backed by the @SJ_MMSBOMR2 and @SJ_MMSBOMR3
' tables. MenuEvent_FormCreate loads the form from an embedded XML resource and sets its modes
' from the user's rights. For users who may edit, it then calls Set_FormData to empty the matrices
' and fill the header defaults. ItemEvent switches panes, removes rows without an item code before
' a save, copies choose-from-list picks into cells, and appends a row once an item code is
' entered. Each click is recorded in sItemID, which MenuEvent reads to decide which matrix gets a
' row from the add-row menu.
Imports PublicClass

Namespace MMS
Public Class MRP_BOMR
    Inherits BaseForm

    Private sTable As String = "@SJ_MMSPRCV1"
    Private sCol As String = "U_FrSGDoc"
    ''' <summary>
    ''' Holds the UID of the last clicked item. The add-row branch in MenuEvent only acts when this
    ''' is Mat2 or Mat3.
    ''' </summary>
    Dim sItemID As String = "" '控制那个矩阵增加行 20190307'

#Region "组件开始运行"
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm, Sform As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)

        ' If this form UID is a key in Form_ModuleHas, the event is cancelled and the form stored
        ' under that key is brought forward. The handling below still runs because nothing returns
        ' here.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    ' F1 and F2 act as tabs: after the click the form shows pane 1 or pane 2.
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "F1" Then
                            oForm.PaneLevel = 1
                        ElseIf pVal.BeforeAction = False And pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        End If
                    ElseIf pVal.BeforeAction = True Then '未生成bom表前并且不是运行模式可以删除非值数据行
                        ' Runs before button 1's own action, so the save sees the pruned matrices.
                        ' In any other form mode no rows are removed.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMSBOMR2", oForm, "U_ItemCode", "", "", "")
                            PublicFun.Menu_Del_MatErrRow("Mat3", "@SJ_MMSBOMR3", oForm, "U_ItemCode", "", "", "")
                        End If
                    End If
                    ' Set on every click, before and after the action, for any item. Clicking a
                    ' header field or button therefore replaces a matrix target, and the add-row
                    ' menu then does nothing.
                    sItemID = pVal.ItemUID '当前点击表格以待右键菜单增加行
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        ' Both matrices share this branch, and oMat2 is bound to whichever matrix
                        ' raised the event.
                        If (pVal.ItemUID = "Mat2" Or pVal.ItemUID = "Mat3") And pVal.ColUID = "ItemCode" Then '内容矩阵点选行
                            Dim oMat2, oMat3 As SAPbouiCOM.Matrix
                            oMat2 = oForm.Items.Item(pVal.ItemUID).Specific '转化矩阵'
                            Try
                                ' Each cell write has its own empty Try, so if one column fails
                                ' the other columns are still set.
                                oMat2.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            Catch ex As Exception
                            End Try
                            Try
                                oMat2.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' Quantity is set to 1 on every pick, replacing any quantity
                                ' already on that row.
                                oMat2.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.string = 1
                            Catch ex As Exception

                            End Try
                            oForm.Refresh()
                        Else
                            ' For a header pick, the code comes from the list. The name is then
                            ' read from the database by the code now in the field, so it follows
                            ' whatever that field holds.
                            If pVal.ItemUID = "ItemCode" Then '语言头'
                                Try '货品编号'
                                    oForm.Items.Item("ItemCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                                Catch ex As Exception
                                End Try

                                Try
                                    oForm.Items.Item("ItemName").Specific.string = PublicFun.Get_ItemName(oForm.Items.Item("ItemCode").Specific.string, GlobalObject.Connection)
                                Catch ex As Exception
                                End Try


                                oForm.Refresh()
                            End If
                        End If
                    End If
                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ' When a changed ItemCode cell in Mat2 is left non-blank, one row is appended
                    ' at the end. The edited row is checked, not the last row. For example, with 3
                    ' rows, entering a new code on row 1 still makes 4 rows.
                    If pVal.BeforeAction = False And pVal.ItemUID = "Mat2" And pVal.ColUID = "ItemCode" Then '产品ID实时增加行'
                        Sform = GlobalObject.SboApplication.Forms.Item(FormUID)
                        Dim omat2 As SAPbouiCOM.Matrix
                        omat2 = Sform.Items.Item("Mat2").Specific
                        If pVal.ItemChanged = True Then
                            If Trim(omat2.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                If omat2.VisualRowCount > 0 Then
                                    omat2.AddRow(1)
                                End If
                            End If
                        End If
                    ElseIf pVal.BeforeAction = False And pVal.ItemUID = "Mat3" And pVal.ColUID = "ItemCode" Then '货品ID实时增加行
                        Sform = GlobalObject.SboApplication.Forms.Item(FormUID)
                        Dim omat3 As SAPbouiCOM.Matrix
                        omat3 = Sform.Items.Item("Mat3").Specific
                        If pVal.ItemChanged = True Then
                            If Trim(omat3.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.String) <> "" Then
                                If omat3.VisualRowCount > 0 Then
                                    omat3.AddRow(1)
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub


    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = GlobalObject.SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        ' Acts only after a record load has completed, and only reads the selected value of the
        ' Status combo.
        If BusinessObjectInfo.BeforeAction = False And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            If oform.Items.Item("Status").Specific.selected.value = "N" Then
            End If
        End If
    End Sub
    '处理菜单消息 »
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        ' Works on the active form rather than a UID from the event, so whichever form is in front
        ' when the menu fires is the one changed.
        oForm = GlobalObject.SboApplication.Forms.ActiveForm()
        ' After any of menus 1288–1291, both Add (1282) and Find (1281) are enabled again.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True) '查找是可用
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '添加
            ' Add stays disabled on this form until Find or one of menus 1288–1291 re-enables it.
            ' Set_FormData then resets the matrices and header.
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True) '查找是可用
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then '查找模式
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then '添加行
            oForm = GlobalObject.SboApplication.Forms.ActiveForm()
            ' The last clicked item decides the matrix. If it was neither Mat2 nor Mat3, no row is
            ' added.
            If sItemID = "Mat2" Then
                PublicFun.Menu_Add_MatrixRow("@SJ_MMSBOMR2", "Mat2", oForm, "ItemCode", "")
            ElseIf sItemID = "Mat3" Then
                PublicFun.Menu_Add_MatrixRow("@SJ_MMSBOMR3", "Mat3", oForm, "ItemCode", "")
            End If
        ElseIf pVal.MenuUID = "1293" And pVal.BeforeAction = False Then '删除行
        End If
    End Sub

    ''' <summary>
    ''' Freezes the form, empties both matrices and prepares them from their tables through
    ''' Menu_Add_MatrixRest. It then stamps the current user and date and selects pane 1. Errors are
    ''' swallowed, and the Finally unfreezes and shows the form, so even a partial failure leaves it
    ''' visible and responsive.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Try
            oForm.Freeze(True)
            Dim oMat2, oMat3 As SAPbouiCOM.Matrix
            oMat2 = oForm.Items.Item("Mat2").Specific
            oMat3 = oForm.Items.Item("Mat3").Specific
            oMat2.Clear()
            oMat3.Clear()
            oMat2.AutoResizeColumns()
            oMat3.AutoResizeColumns()

            '数值矩阵'
            oForm.Items.Item("Mat2").Enabled = True
            PublicFun.Menu_Add_MatrixRest("@SJ_MMSBOMR2", "Mat2", oForm)
            '语言矩阵'
            oForm.Items.Item("Mat3").Enabled = True
            PublicFun.Menu_Add_MatrixRest("@SJ_MMSBOMR3", "Mat3", oForm)
            PublicFun.Set_ItemValue("DocUser", oForm, GlobalObject.SboApplication.Company.UserName, "WL_XL") '提报人员
            PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")

            oForm.PaneLevel = 1
            ' This programmatic click raises the click event that ItemEvent handles. That selects
            ' pane 1 and sets sItemID to F1, so no matrix remains targeted.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
            oForm.Visible = True
        End Try
    End Sub

#End Region

#Region "创建窗体"
    ''' <summary>
    ''' Acts only before the menu action. Superusers and users whose MRP_BOMR right is F get an
    ''' editable form prepared by Set_FormData. Everyone else gets the form in OK mode, with
    ''' view-only supported modes plus flag 4 and no defaults filled.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim sXmlStr As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            '权限：菜单中的非管理页菜单都可添加数据'
            If PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicFun.Get_FormRight("MRP_BOMR", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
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
            ' Set again here because the restricted branch never reaches Set_FormData.
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
#End Region

End Class
End Namespace
