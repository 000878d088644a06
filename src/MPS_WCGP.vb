' Runs an SAP Business One form that edits one record with two matrices, Mat1 (operation code and
' name per row) and Mat2 (BYContent text rows), handled through the @SJ_MMSWCGP1 and @SJ_MMSWCGP2
' tables, plus a grid pane listing open work-order rows for the record's resource.
' MenuEvent_FormCreate builds the form and, depending on the user's rights, calls Set_FormData to
' put it into Add mode. After that, MenuEvent and ItemEvent route menu and item events to the
' private handlers. Set_FormData is the shared reset path for both creation and the Add menu.
' Saving is refused when Mat2 holds only one blank row, and the hl2 grid pane loads only in OK
' mode.
Option Explicit Off
Imports PublicClass

Namespace MMS
Public Class MPS_WCGP
    Inherits BaseForm
    ''' <summary>
    ''' Reads the active form and both matrices before checking the menu ID, so the active form must
    ''' contain Mat1 and Mat2 even for menus this method ignores.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific

        ' BeforeAction is not checked here, so the reset in Set_FormData runs on both the before
        ' and the after pass of Add.
        If pVal.MenuUID = "1282" Then '-- Add Data
            oForm.Freeze(True)
            Set_FormData(oForm)
            oForm.Freeze(False) '20170713 New
        ElseIf pVal.MenuUID = "1281" Then '-- Find
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then '-- Move  
            Menu_Navigate(pVal)
        ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then '-- Add Row
            ' An empty matrix is first reset through Menu_Add_MatrixRest, and only then is a row
            ' appended. The append uses COPCode as the key column for Mat1 and BYContent for Mat2.
            If oMat1.VisualRowCount = 0 Then PublicFun.Menu_Add_MatrixRest("@SJ_MMSWCGP1", "Mat1", oForm) '2014-9-15
            If oMat2.VisualRowCount = 0 Then PublicFun.Menu_Add_MatrixRest("@SJ_MMSWCGP2", "Mat2", oForm)
            PublicFun.Menu_Add_MatrixRow("@SJ_MMSWCGP1", "Mat1", oForm, "COPCode", "")
            PublicFun.Menu_Add_MatrixRow("@SJ_MMSWCGP2", "Mat2", oForm, "BYContent", "")
        End If
    End Sub
    ''' <summary>
    ''' Runs on both passes of every navigation menu (1288–1291) and only re-enables Add and Find.
    ''' It does not touch the form's data or mode.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True) '-- Add New Record
        oForm.EnableMenu("1281", True) '-- Find Record
    End Sub
    ''' <summary>
    ''' After Find takes effect, Add is re-enabled and Find is disabled so Find cannot be chosen
    ''' again while the form is already in find state.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If Not pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True) '-- Add New Record
            oForm.EnableMenu("1281", False) '-- Find Record
        End If
    End Sub
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If Not pVal.BeforeAction Then
            Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", False) '-- Add New Record
            oForm.EnableMenu("1281", True) '-- Find Record
        End If
    End Sub
    ''' <summary>
    ''' Only lost-focus is handled inline. Click, choose-from-list and resize go to their own
    ''' handlers, and every other event type passes through untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
                Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
                If pVal.Before_Action = False Then
                    ' The check fires only when leaving the BYContent cell of the last visible
                    ' Mat2 row. With three rows, leaving row 3 with text in it appends row 4, so a
                    ' blank row stays available for the next entry.
                    If pVal.ColUID = "BYContent" And pVal.ItemUID = "Mat2" And pVal.Row = oMat2.VisualRowCount Then
                        If oMat2.Columns.Item("BYContent").Cells.Item(pVal.Row).Specific.string <> "" Then
                            PublicFun.Menu_Add_MatrixRow("@SJ_MMSWCGP2", "Mat2", oForm, "BYContent", "")
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                Item_FORM_RESIZE(FormUID, pVal, BubbleEvent) '20170713
        End Select
    End Sub
    ''' <summary>
    ''' Runs only after the resize and only while the form is visible, because item positions are
    ''' read from the laid-out form.
    ''' </summary>
    Private Sub Item_FORM_RESIZE(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) '20170713
        Dim oForm As SAPbouiCOM.Form
        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False And oForm.Visible = True Then
            ' Stretches RECT so its right edge sits 5 units past the grid's right edge. For
            ' example, RECT.Left 10, Grid.Left 20 and Grid.Width 500 give width 515, ending at 525
            ' against the grid's 520.
            oForm.Items.Item("RECT").Width = oForm.Items.Item("Grid").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Grid").Width + 5
            ' Uses the same rule vertically with a 10-unit margin below the grid's bottom edge.
            oForm.Items.Item("RECT").Height = oForm.Items.Item("Grid").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Grid").Height + 10
            ' Aligns the right edge of Name with the right edge of WCCode. For example, WCCode at
            ' 200 with width 80 and Name at 120 give Name a width of 160.
            oForm.Items.Item("Name").Width = oForm.Items.Item("WCCode").Left + oForm.Items.Item("WCCode").Width - oForm.Items.Item("Name").Left
        End If
    End Sub
    ''' <summary>
    ''' Every handler here reads column values from index 0, meaning the first selected row of the
    ''' choose-from-list result.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim oMat1 As SAPbouiCOM.Matrix
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = "WCCode" Then
                Try
                    ' Each assignment sits in its own empty Try, so a failed lookup leaves the
                    ' field unchanged and no error is shown.
                    oForm.Items.Item(pVal.ItemUID).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception
                End Try
            ElseIf pVal.ItemUID = "OPCode" Then
                Try
                    oForm.Items.Item(pVal.ItemUID).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception
                End Try
            End If
            ' Any completed choose-from-list on this form moves OK mode to Update mode, even when
            ' the chosen value is the same as before, so the record can be saved.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End If
            If pVal.ItemUID = "Mat1" And pVal.ColUID = "COPCode" Then
                oMat1 = oForm.Items.Item("Mat1").Specific
                Try
                    oMat1.Columns.Item("COPCode").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception
                End Try
                ' OPName is filled from the Name column in a separate Try, so a failure while
                ' writing the code does not stop the name from being written.
                Try
                    oMat1.Columns.Item("OPName").Cells.Item(pVal.Row).Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' The whole body is inside one Try with an empty Catch, so any error in these branches is
    ''' silently dropped.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.Item(FormUID)
        Dim strXML As String = oForm.GetAsXML()
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Try
            If pVal.ItemUID = "hl1" And pVal.BeforeAction = False Then
                oForm.PaneLevel = 1
            ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = True And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                oForm.Freeze(True)
                ' Calls Menu_Del_MatErrRow with Mat2, its table and the U_BYContent field before
                ' the emptiness check runs.
                PublicFun.Menu_Del_MatErrRow("Mat2", "@SJ_MMSWCGP2", oForm, "U_BYContent", "", "", "") 'V2
                Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
                ' After that cleanup, a single remaining row with blank BYContent means no content
                ' was entered. The save is cancelled with a status-bar message, and the form is
                ' unfrozen before exiting so it does not stay frozen.
                If oMat.VisualRowCount = 1 And oMat.Columns.Item("BYContent").Cells.Item(1).Specific.String = "" Then
                    GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据,请维护保养内容!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    oForm.Freeze(False)
                    Exit Sub
                End If
                oForm.Freeze(False)
            ElseIf pVal.ItemUID = "hl2" Then
                If pVal.BeforeAction Then
                    ' Switching to the hl2 pane is cancelled unless the form is in OK mode, so the
                    ' grid is only built for a saved record.
                    If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                Else
                    oForm.PaneLevel = 2
                    Dim strSQL As String = ""
                    Dim resrows() As DataRow
                    ' The resource key is the form's Code field. Its single quotes are doubled
                    ' when it is placed into the SQL text.
                    Dim strRes As String = oForm.Items.Item("Code").Specific.string
                    ' Selects rows of @SJ_MMSDSPH for this resource whose reported quantity is
                    ' still below the planned quantity, with nulls counted as 0. For example,
                    ' U_SQty 100 with U_FeeQty 40 gives −60 and the row is listed, while U_FeeQty
                    ' 100 gives 0 and the row is left out.
                    strSQL = " Select Isnull(U_WcRes,'') 资源信息,Isnull(U_ItemCode ,'') 物料代码,Isnull(U_ItemName,'')  物料描述, " & vbLf & _
                             "       Isnull(DocEntry,'')  施工单编号,Isnull(U_WODoc,'')  生产订单,Isnull(U_SODoc,'')  关键字标题, " & vbLf & _
                             "       case When U_DocType = 'A' Then N'正常工单' " & vbLf & _
                             "            When U_DocType = 'B' Then N'返工工单' " & vbLf & _
                             "            else '' " & vbLf & _
                             "            end 单据类型, " & vbLf & _
                             "       Isnull(U_DeptCode,'')  车间代码,Isnull(U_Shift,'')  班组,Isnull(U_WCenter ,'') 工作中心, " & vbLf & _
                             "       Isnull(U_RTCode,'')  工艺代码,Isnull(U_RTName,'')  工艺描述,Isnull(U_OPOrder,'')  工序序号, " & vbLf & _
                             "       Isnull(U_OPCode,'')  工序代码,Isnull(U_OPName,'')  工序描述, " & vbLf & _
                             "       case When U_OPType = 'A' Then N'外协加工' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType = 'B' Then N'外协驻厂加工' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType = 'C' Then N'自制生产' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType = 'D' Then N'质检(全检)' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType = 'E' Then N'质检(巡检)' " & vbLf & _
                             vbTab & vbTab & "    else '' " & vbLf & _
                             "       end 工序类型, " & vbLf & _
                             "       Isnull(U_CheckDoc,'')  检验模版单,Isnull(U_CardCode,'')  加工商代码,Isnull(U_CardName,'')  加工商名称, " & vbLf & _
                             "       case When U_OPType2 = 'F' Then N'首道工序' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType2 = 'M' Then N'中间工序' " & vbLf & _
                             vbTab & vbTab & "    When U_OPType2 = 'E' Then N'入库工序' " & vbLf & _
                             vbTab & vbTab & "    else '' " & vbLf & _
                             "       end 工序类型, " & vbLf & _
                             "       Isnull(U_NOPCode,'')  下道工序, U_SQty 加工数量,U_FeeQty 已报工数量, " & vbLf & _
                             "       U_FaiQty 不合格数量,U_WIPQty WIP数量,U_QuaQty 合格数量, " & vbLf & _
                             "       U_ScrQty 报废数量,U_FrDate 开始日期,U_FrTime 开始时间, " & vbLf & _
                             "       U_ToDate 结束日期,U_ToTime 结束时间,Isnull(U_User,'')  制单人, " & vbLf & _
                             "       U_Date 制单日期,Isnull(U_Remark,'') 备注 " & vbLf & _
                             " From [@SJ_MMSDSPH]  " & vbLf & _
                             " Where Isnull(U_WcRes,'') = '" & Replace(strRes, "'", "''") & "' and (Isnull(U_FeeQty,0) - Isnull(U_SQty,0) <0)" ' 20170428  
                    ' This first run only tells whether any rows exist. The grid itself is filled
                    ' by the second run of the same SQL through the form data table.
                    resrows = PublicFun.Get_DataRow(strSQL, GlobalObject.Connection, "")
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific
                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                    ' The grid is cleared before the row check, so a resource with no matching
                    ' rows ends up with an empty grid and the status message.
                    oGrid.DataTable.Clear()
                    If resrows.Length > 0 Then
                        oForm.Freeze(True)
                        Dim odt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                        oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
                        Dim j As Integer
                        ' Every result column is made read-only and sortable, because the grid
                        ' only displays the query.
                        For j = 0 To oGrid.Columns.Count - 1
                            oGrid.Columns.Item(j).Editable = False
                            oGrid.Columns.Item(j).TitleObject.Sortable = True
                        Next
                        CType(oGrid.Columns.Item("生产订单"), Object).LinkedObjectType = "202"
                        CType(oGrid.Columns.Item("物料代码"), Object).LinkedObjectType = "4"
                        CType(oGrid.Columns.Item("加工商代码"), Object).LinkedObjectType = "2"
                        oForm.Freeze(False)
                    Else
                        GlobalObject.SboApplication.SetStatusBarMessage("未在施工单查到当前资源派工信息或当前资源未被占用!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If
            ElseIf pVal.ItemUID = "hl3" Then
                oForm.PaneLevel = 3
            ElseIf pVal.ItemUID = "hl4" Then
                oForm.PaneLevel = 4
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Everything happens only on the before pass, including creating the form from the embedded
    ''' resource named by docFormXml and showing it.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction Then

            Dim oForm As SAPbouiCOM.Form = PublicFun.FormCreate(GlobalObject.SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
            ' Super users skip the rights lookup and get the Add-mode setup with the form's
            ' default supported modes.
            If Not PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                ' For other users, a rights value of "F" allows every mode plus the Add-mode
                ' setup. Any other value opens the form in OK mode, and supported modes become 8
                ' plus 4, giving 12.
                If PublicFun.Get_FormRight("MPS_WCGP", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 8 '-- Update only
                    oForm.SupportedModes = oForm.SupportedModes + 4 '-- view mode only
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The form is shown last, so all mode and data setup happens before it becomes
            ' visible.
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Puts the form into Add mode on pane 1, resets both matrices and resizes their columns.
    ''' Freezing around these steps avoids redrawing the form after each one.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        oForm.Freeze(True)
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oForm.PaneLevel = 1
        PublicFun.Menu_Add_MatrixRest("@SJ_MMSWCGP1", "Mat1", oForm)
        PublicFun.Menu_Add_MatrixRest("@SJ_MMSWCGP2", "Mat2", oForm) '2014-11-4
        oMat1.AutoResizeColumns()
        oMat2.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub
End Class
End Namespace
