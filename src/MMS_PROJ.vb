' Drives a project form whose matrix Mat1 lists employees with start and end dates and summed
' hours, and which saves to the @SJ_PROJ header and @SJ_PROJ1 line tables. ItemEvent checks a save
' before it happens, adds a blank line at the end of the matrix, fills employee names from OHEM
' and, on a double-click on a summed-hours cell, opens a child allocation form filled from
' UserWorkTime. The parent and child form UIDs are recorded in two shared GlobalObject maps, and
' while the parent has a child the parent's events are cancelled and focus goes to the child.
' MenuEvent_FormCreate builds the form and applies user rights, and Set_FormData supplies the
' defaults both there and on the Add menu.
Imports PublicClass.PublicFun
Imports System.Reflection

Namespace MMS
Public Class MMS_PROJ
    Inherits BaseForm

    Public Sub New()

    End Sub
    ''' <summary>
    ''' oForm and oMat are resolved before the event type is checked, so every form routed here must
    ''' contain an item named Mat1.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMat As SAPbouiCOM.Matrix
        Dim sSql As String = ""
        Dim ret As Integer
        Dim dr As DataRow()

        oForm = GlobalObject.SboApplication.Forms.Item(FormUID)
        oMat = oForm.Items.Item("Mat1").Specific

        ' Form_ModuleHas maps a parent form UID to the UID of the child form it opened; while that
        ' entry exists, an event on the parent is cancelled and the child is brought to the front,
        ' keeping the user in the child until it is closed.
        If GlobalObject.Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            GlobalObject.SboApplication.Forms.Item(GlobalObject.Form_ModuleHas(pVal.FormUID).ToString()).Select()
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Runs after a double-click on a SumManHour cell; anything but OK mode stops here
                ' with a status message.
                If pVal.ItemUID = "Mat1" And pVal.ColUID = "SumManHour" And Not pVal.BeforeAction Then
                    If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        GlobalObject.SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oMat = oForm.Items.Item("Mat1").Specific
                    ' The cell text is converted implicitly to Double, so the cell must hold a
                    ' number or the conversion throws.
                    Dim Qty As Double = oMat.Columns.Item("SumManHour").Cells.Item(pVal.Row).Specific.string
                    '人员代码,开始时间，结束时间
                    Dim UserCode As String = oMat.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string
                    Dim StartDate As Date = oMat.Columns.Item("StartDate").Cells.Item(pVal.Row).Specific.string
                    Dim EndDate As Date = oMat.Columns.Item("EndDate").Cells.Item(pVal.Row).Specific.string
                    Dim ProjCode As String = oForm.Items.Item("ProjCode").Specific.string
                    Dim oForm_RM As SAPbouiCOM.Form = oForm
                    '创建窗体 项目_工时分配
                    GlobalObject.IsSelectRow = pVal.Row
                    ' The child form is built from an XML resource embedded in this assembly; from
                    ' here on oForm is the child and oForm_RM still refers to the project form.
                    oForm = FormCreate(GlobalObject.SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.项目工时分配_选择.xml"), GlobalObject.FormCount, MMS_INIT.sTitleKeyName)
                    '记录窗体与模块的信息
                    GlobalObject.Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    ' Together with the line above, records the link in both directions: project
                    ' UID to child UID, and child UID to project UID. A child's form-close handler
                    ' has to remove both entries, as MRP_PROJ_LPRDP does.
                    GlobalObject.Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                    '带出数量
                    oForm.Items.Item("Qty").Specific.string = Qty
                    '搜索人员 + 日期 + 相应任务
                    Dim oGrid As SAPbouiCOM.Grid
                    oGrid = oForm.Items.Item("Grid").Specific

                    ' UserWorkTime has no project name, so the name is copied from this form as a
                    ' literal column. Both date bounds are inclusive and use the cells' stored
                    ' values (yyyyMMdd), not the parsed StartDate and EndDate.
                    sSql = "  select t1.ID 唯一标识, t1.project 项目编号 ,'" & Replace(oForm_RM.Items.Item("ProjName").Specific.string, "'", "''") & "' 项目名称
                                    ,t1.usercode 人员代码,t1.username 人员名称, t1.TimeByDP 分配数量,
                               t1.dueDate  研发日期
                            from UserWorkTime t1
                            where usercode = '" & Replace(UserCode, "'", "''") & "'  and project = '" & Replace(ProjCode, "'", "''") & "' 
                            and dueDate <=  '" & Replace(oMat.Columns.Item("EndDate").Cells.Item(pVal.Row).Specific.Value, "'", "''") & "' 
                            and dueDate >=  '" & Replace(oMat.Columns.Item("StartDate").Cells.Item(pVal.Row).Specific.Value, "'", "''") & "' "
                    ' Freeze suspends redraw while the grid is filled; the Finally unfreezes the
                    ' child even when the query or a column lookup throws.
                    oForm.Freeze(True)
                    Try
                    oForm.DataSources.DataTables.Item("DataTable")
                    ' The query runs on the form's first data table while the grid binds by the
                    ' name DataTable, so the form XML must make that table the first one. Grid
                    ' column names come from the SQL aliases, so renaming an alias requires
                    ' changing the column lookups below.
                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(sSql)

                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")
                    oGrid.Columns.Item("唯一标识").Editable = False
                    oGrid.Columns.Item("项目编号").Editable = False
                    oGrid.Columns.Item("项目名称").Editable = False
                    oGrid.Columns.Item("人员代码").Editable = False
                    oGrid.Columns.Item("人员名称").Editable = False
                    oGrid.Columns.Item("研发日期").Editable = False
                    ' Only the allocation column can be edited; the automatic sum shows its total
                    ' in the grid footer.
                    oGrid.Columns.Item("分配数量").Editable = True
                    oGrid.Columns.Item("分配数量").ColumnSetting.SumType = SAPbouiCOM.BoColumnSumType.bst_Auto

                    Finally
                        oForm.Freeze(False)
                    End Try

                End If
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                ' After EmpCode changes on the last matrix row and is not empty, a new row is
                ' appended so there is a free line to type into; errors are ignored.
                If pVal.BeforeAction = False AndAlso pVal.ItemUID = "Mat1" AndAlso pVal.ColUID = "EmpCode" Then
                    If oMat.RowCount = pVal.Row Then
                        If pVal.ItemChanged Then
                            Try
                                If oMat.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                                    oMat.AddRow(1)
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction Then
                    ' Item "1" is the form's main button; before an add or update goes ahead, each
                    ' check below can cancel it by setting BubbleEvent to False and leaving.
                    If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then

                        ret = oMat.VisualRowCount
                        Menu_Del_MatErrRow("Mat1", "@SJ_PROJ1", oForm, "U_EmpCode", "", "", "") '执行Mat1矩阵的删除空行子程
                        ret = oMat.VisualRowCount
                        oMat = oForm.Items.Item("Mat1").Specific
                        ret = oMat.VisualRowCount
                        '不能保存空行
                        If oMat.VisualRowCount = 1 Then
                            If Trim(oMat.Columns.Item("EmpCode").Cells.Item(1).Specific.string) = "" Then
                                GlobalObject.SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If

                        If Trim(oForm.Items.Item("ProjCode").Specific.string) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("项目代码不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        End If

                        ' A stored row with the same project code is accepted only when its
                        ' DocEntry equals the one on the form, that is, the record being updated.
                        ' For example, if P01 is stored with DocEntry 5, saving DocEntry 5 with
                        ' P01 passes while a record with any other DocEntry carrying P01 is
                        ' refused.
                        sSql = " select *   from  [dbo].[@SJ_PROJ] t1 where U_ProjCode = '" & Replace(oForm.Items.Item("ProjCode").Specific.string, "'", "''") & "'"
                        dr = Get_DataRow(sSql, GlobalObject.Connection, "")

                        If dr.Count > 0 Then
                            If Trim(dr(0).Item("DocEntry")) <> oForm.Items.Item("DocEntry").Specific.string Then
                                GlobalObject.SboApplication.SetStatusBarMessage("项目代码不能重复!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' Both header dates are required before saving.
                        If Trim(oForm.Items.Item("StartDate").Specific.string) = "" OrElse Trim(oForm.Items.Item("EndDate").Specific.string) = "" Then
                            GlobalObject.SboApplication.SetStatusBarMessage("项目开始和结束时间不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub


                        End If

                    End If
                Else
                    If Not pVal.BeforeAction Then
                        If pVal.ItemUID = "F1" Then
                            ' After the click, tabs F1 and F2 switch the form between panes 1 and
                            ' 2.
                            oForm.PaneLevel = 1
                        ElseIf pVal.ItemUID = "F2" Then
                            oForm.PaneLevel = 2
                        End If

                    End If

                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "Mat1" Then
                    If pVal.ColUID = "EmpCode" And Not pVal.BeforeAction Then
                        Try
                            '得到EmpCode的值 
                            oMat.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID", 0)
                            ' Reads the employee back from OHEM to fill the name as last, middle
                            ' and first name joined without separators; any error in this block is
                            ' swallowed.
                            Dim strSql = "SELECT * FROM OHEM where empID = '" & Replace(oMat.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string, "'", "''") & "'"
                            Dim dt() As DataRow
                            dt = Get_DataRow(strSql, GlobalObject.Connection, "")
                            If dt.Length > 0 Then
                                oMat.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string = dt(0).Item("empID")
                                oMat.Columns.Item("EmpName").Cells.Item(pVal.Row).Specific.string = dt(0).Item("lastName") + dt(0).Item("middleName") + dt(0).Item("firstName")
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                End If
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED

        End Select
    End Sub
    ''' <summary>
    ''' Acts only after each menu action has run, enabling or disabling the Add (1282) and Find
    ''' (1281) menus to match the new state.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = GlobalObject.SboApplication.Forms.ActiveForm

        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And Not pVal.BeforeAction Then
            '单据切换
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1282", True)
            ' After moving between records both Add and Find are enabled again.
            oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And Not pVal.BeforeAction Then
            '添加
            oForm.EnableMenu("1282", False)
            ' Entering Add mode turns Add off and refills the defaults of a new record through
            ' Set_FormData.
            oForm.EnableMenu("1281", True)
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then
            '查找
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)

        ElseIf pVal.MenuUID = "1292" And Not pVal.BeforeAction Then
            ' Menu 1292 appends a line to Mat1 through the shared helper, bound to @SJ_PROJ1 with
            ' EmpCode as the key column.
            Menu_Add_MatrixRow("@SJ_PROJ1", "Mat1", oForm, "EmpCode", "")

        End If

    End Sub

    ''' <summary>
    ''' Builds the project form before the menu action proceeds; docFormXml names the embedded
    ''' resource holding its layout. For users who are not superusers, the right returned for
    ''' MMS_PROJ decides the modes: F sets all modes, anything else opens the form in OK mode
    ''' limited to view plus the flag value 4. Superusers keep the modes set by the form XML.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction = True Then
            oForm = FormCreate_AddFields(GlobalObject.SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, GlobalObject.Connection, "", "") '创建窗体
            If Not Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) Then
                If Get_FormRight("MMS_PROJ", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then '权限为F，失效窗体和失效弹出菜单
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All

                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4

                End If
            Else

            End If


            ' Defaults are filled and pane 1 chosen before the form is made visible.
            Set_FormData(oForm)
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim DocDate As String = Get_NowDate(GlobalObject.Connection)
        Dim UserCode As String = GlobalObject.SboApplication.Company.UserName '登陆人
        Dim oMat As SAPbouiCOM.Matrix
        oMat = oForm.Items.Item("Mat1").Specific
        ' Freeze keeps the form from redrawing until every default is written.
        oForm.Freeze(True)
        Menu_Add_MatrixRest("@SJ_PROJ", "Mat1", oForm)
        Set_ItemValue_DBS("U_DocDate", oForm, DocDate, "@SJ_PROJ", "WL_XL")
        Set_ItemValue_DBS("U_User", oForm, UserCode, "@SJ_PROJ", "WL_XL")
        ' 自动调整列宽
        oMat.AutoResizeColumns()
        oForm.Freeze(False)

    End Sub
End Class
End Namespace
