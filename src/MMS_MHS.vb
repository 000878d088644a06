' Maintains a daily hours document whose matrix Mat1 lists employees with man-hours and quantity
' and price columns under a header date, UserDate. Double-clicking a ManHour cell opens an
' allocation form for that employee and date, and links parent and child both ways through
' Form_ModuleHas and Module_FormModuleHas. While that link exists, every item event on this form
' is cancelled and the child is brought forward. The validation, choose-from-list and Add/Update
' handlers keep line totals, employee names and line dates in step. Set_FormData supplies the
' default date and user when the form is created or menu 1282 is chosen.
Imports System.Reflection
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace MMS
Public Class MMS_MHS
    Inherits BaseForm

    Public Sub New()
    End Sub

    Private Function SqlText(ByVal value As Object) As String
        Return Replace(CStr(value & ""), "'", "''")
    End Function

    ''' <summary>
    ''' Mat1 is looked up before any event is examined, so every form routed here must have an item
    ''' named Mat1.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix '矩阵
        Dim dt_Temp As DataRow()
        Dim strSQL As String = ""

        oForm = SboApplication.Forms.Item(FormUID)
        oMatrix = oForm.Items.Item("Mat1").Specific

        ' The event is cancelled and the open child selected, but the Select Case below still runs
        ' with BubbleEvent already False.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) = True Then
            BubbleEvent = False '转入已打开窗体
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case BoEventTypes.et_DOUBLE_CLICK
                If pVal.ItemUID = "Mat1" And pVal.ColUID = "ManHour" And pVal.BeforeAction = False Then

                    ' Only OK mode is accepted, which in SAP Business One means the shown document
                    ' has no unsaved changes.
                    If oForm.Mode <> BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If

                    '弹出
                    oMatrix = oForm.Items.Item("Mat1").Specific

                    ' A blank ManHour cell counts as 0, and "7.5" gives 7.5.
                    Dim _Qty = CType(IIf(oMatrix.Columns.Item("ManHour").Cells.Item(pVal.Row).Specific.string = "", "0", oMatrix.Columns.Item("ManHour").Cells.Item(pVal.Row).Specific.string), Double)
                    Dim _EmpCode As String = oMatrix.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string
                    Dim _IDate As Date = oForm.Items.Item("UserDate").Specific.string

                    Dim oForm1 As SAPbouiCOM.Form
                    Dim oGrid As Grid
                    ' oForm1 keeps the parent because oForm is reassigned to the new child next,
                    ' so every UserDate read in the query goes through oForm1.
                    oForm1 = oForm
                    IsSelectRow = pVal.Row
                    oForm = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.工时分配_选择.xml"), FormCount, sTitleKeyName)
                    ' The parent-to-child entry is the one checked at the top of this handler, and
                    ' the child-to-parent entry lets the child's close handler remove both.
                    Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                    Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)

                    ' The clicked ManHour becomes the child's Qty, the total its grid rows must
                    ' match before they are saved.
                    oForm.Items.Item("Qty").Specific.string = _Qty
                    '数据 Grid

                    oGrid = oForm.Items.Item("Grid").Specific

                    strSQL = "    select t3.ID 唯一标识, t2.U_ProjCode 项目编号 ,t2.U_ProjName 项目名称,t1.U_EmpCode 人员代码,t1.U_EmpName 人员名称, t3.TimeByDP 分配数量,
                                '" & SqlText(oForm1.Items.Item("UserDate").Specific.string) & "' 研发日期
                            from [@SJ_PROJ1] t1 left join  [@SJ_PROJ] t2 on t1.DocEntry = t2.DocEntry 
	                            left join UserWorkTime t3 on t2.U_ProjCode = t3.project  and t1.U_EmpCode = t3.usercode 
                            where t1.U_EmpCode = '" & SqlText(_EmpCode) & "' and t1.U_StartDate <= '" & SqlText(oForm1.Items.Item("UserDate").Specific.string) & "'  
                                and t1.U_EndDate >= '" & SqlText(oForm1.Items.Item("UserDate").Specific.string) & "'
	                            and t3.dueDate = '" & SqlText(oForm1.Items.Item("UserDate").Specific.string) & "'  "

                    '原来的
                    strSQL = "    select t3.ID 唯一标识, t2.U_ProjCode 项目编号 ,t2.U_ProjName 项目名称,t1.U_EmpCode 人员代码,t1.U_EmpName 人员名称, t3.TimeByDP 分配数量,
                                '" & SqlText(oForm1.Items.Item("UserDate").Specific.Value) & "' 研发日期
                            from [@SJ_PROJ1] t1 left join  [@SJ_PROJ] t2 on t1.DocEntry = t2.DocEntry 
	                            left join (select * from  UserWorkTime where dueDate = '" & SqlText(oForm1.Items.Item("UserDate").Specific.Value) & "') t3 
                                        on t2.U_ProjCode = t3.project  and t1.U_EmpCode = t3.usercode 
                            where t1.U_EmpCode = '" & SqlText(_EmpCode) & "' and t1.U_StartDate <= '" & SqlText(oForm1.Items.Item("UserDate").Specific.Value) & "'  
                                and t1.U_EndDate >= '" & SqlText(oForm1.Items.Item("UserDate").Specific.Value) & "'
	                          --  and t3.dueDate = '" & SqlText(oForm1.Items.Item("UserDate").Specific.string) & "'  "


                    ' The Finally block undoes Freeze, so a failing query or column lookup does
                    ' not leave the child frozen.
                    oForm.Freeze(True)
                    Try
                    oForm.DataSources.DataTables.Item("DataTable")

                    ' The last query assigned lists each @SJ_PROJ1 line for this employee whose
                    ' start and end dates enclose UserDate, left-joined to that day's UserWorkTime
                    ' rows. Projects with no saved split therefore still appear, with an empty
                    ' 唯一标识 and 分配数量. The code relies on data table 0 being the one named DataTable
                    ' that is bound next.
                    oForm.DataSources.DataTables.Item(0).ExecuteQuery(strSQL)
                    oGrid.DataTable = oForm.DataSources.DataTables.Item("DataTable")

                    ' Only 分配数量 stays editable; the other columns are the keys and labels the
                    ' child writes back unchanged.
                    oGrid.Columns.Item("唯一标识").Editable = False
                    oGrid.Columns.Item("项目编号").Editable = False
                    oGrid.Columns.Item("项目名称").Editable = False
                    oGrid.Columns.Item("人员代码").Editable = False
                    oGrid.Columns.Item("人员名称").Editable = False
                    oGrid.Columns.Item("研发日期").Editable = False
                    oGrid.Columns.Item("分配数量").Editable = True

                    ' The column is cast to Object so ColumnSetting is reached by late binding,
                    ' and the automatic sum shows the total to compare with Qty.
                    CType(oGrid.Columns.Item("分配数量"), Object).ColumnSetting.SumType = BoColumnSumType.bst_Auto

                    Finally
                        oForm.Freeze(False)
                    End Try

                End If
            Case BoEventTypes.et_VALIDATE
                ' Keeps NewTotal equal to NewQty times NewPrice, with blanks taken as 0, so 3 and
                ' 2.5 give 7.5; late binding converts the two strings to numbers before
                ' multiplying.
                If pVal.BeforeAction = False And pVal.ItemUID = "Mat1" And (pVal.ColUID = "NewQty" Or pVal.ColUID = "NewPrice") Then
                    If pVal.ItemChanged = True Then
                        oMatrix.Columns.Item("NewTotal").Cells.Item(pVal.Row).Specific.string = IIf(oMatrix.Columns.Item("NewQty").Cells.Item(pVal.Row).Specific.string = "", "0", oMatrix.Columns.Item("NewQty").Cells.Item(pVal.Row).Specific.string) _
                        * IIf(oMatrix.Columns.Item("NewPrice").Cells.Item(pVal.Row).Specific.string = "", "0", oMatrix.Columns.Item("NewPrice").Cells.Item(pVal.Row).Specific.string)
                        oForm.Refresh()
                    End If

                End If
                ' Filling EmpCode on the last row appends a fresh row, so there is always a blank
                ' line to type into, and a failing AddRow is ignored.
                If pVal.BeforeAction = False And pVal.ItemUID = "Mat1" And pVal.ColUID = "EmpCode" Then
                    If oMatrix.RowCount = pVal.Row Then
                        If pVal.ItemChanged = True Then

                            Try
                                If oMatrix.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                                    oMatrix.AddRow(1)
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                End If
            Case BoEventTypes.et_CLICK
                If pVal.BeforeAction = True Then

                    ' This runs before button 1 processes the Add or Update, so cancelling here
                    ' stops the save.
                    If pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then
                        Dim k As Integer

                        k = oMatrix.VisualRowCount
                        Menu_Del_MatErrRow("Mat1", "@SJ_MHS1", oForm, "U_EmpCode")
                        k = oMatrix.VisualRowCount

                        '==================== 2019-07-02 Add
                        oMatrix = oForm.Items.Item("Mat1").Specific
                        ' The row count is read after Menu_Del_MatErrRow, which may change the
                        ' matrix, so the date loop covers exactly the rows that remain.
                        k = oMatrix.VisualRowCount
                        If oMatrix.VisualRowCount = 1 Then
                            If Trim(oMatrix.Columns.Item("EmpCode").Cells.Item(1).Specific.string) = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        If Trim(oForm.Items.Item("UserDate").Specific.string) = "" Then
                            SboApplication.SetStatusBarMessage("考勤日期不能为空(表头)!", BoMessageTime.bmt_Short)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Matrix rows are numbered from 1, and each line's Date is overwritten
                        ' with the header UserDate.
                        For i As Integer = 1 To k
                            oMatrix.Columns.Item("Date").Cells.Item(i).Specific.string = oForm.Items.Item("UserDate").Specific.string
                        Next
                    End If
                Else
                    If pVal.BeforeAction = False Then
                    End If
                End If

            Case BoEventTypes.et_CHOOSE_FROM_LIST
                If pVal.ItemUID = "Mat1" Then

                    If pVal.ColUID = "EmpCode" And pVal.BeforeAction = False Then
                        Try
                            ' The chosen empID is written first and then used to query OHEM; if no
                            ' row matches, the name cell is left as it was.
                            oMatrix.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "empID")
                            Dim strSQL1 = "SELECT * FROM OHEM where empID = '" & SqlText(oMatrix.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string) & "'"

                            dt_Temp = Get_DataRow(strSQL1, Connection, "")
                            If dt_Temp.Length > 0 Then
                                oMatrix.Columns.Item("EmpCode").Cells.Item(pVal.Row).Specific.string = dt_Temp(0).Item("empID")
                                ' The parts are joined with no separator, so "A", "" and "B" give
                                ' "AB".
                                oMatrix.Columns.Item("EmpName").Cells.Item(pVal.Row).Specific.string = dt_Temp(0).Item("lastName") + dt_Temp(0).Item("middleName") + dt_Temp(0).Item("firstName")
                            End If
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.Message, BoMessageTime.bmt_Short)
                        End Try

                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED


        End Select


    End Sub

    ''' <summary>
    ''' Works on whichever form is active and only after the menu action. Choosing 1281 or 1282
    ''' disables that menu and enables the other, while 1288 to 1291 enable both.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True) : oForm.EnableMenu("1282", True) : oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", False) : oForm.EnableMenu("1281", True)
            Set_FormData(oForm)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False Then
            oForm.EnableMenu("1282", True) : oForm.EnableMenu("1281", False)
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then

            Menu_Add_MatrixRow("@SJ_MHS1", "Mat1", oForm, "EmpCode")

        End If

    End Sub
    ''' <summary>
    ''' Runs only before the menu action. It builds the form from the embedded resource named by
    ''' docFormXml, sets its modes by user rights, fills the defaults and then shows it.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form

        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Superusers keep the modes the created form already has. Other users with right F get
            ' every mode, and all others are put in OK mode with SupportedModes ending at 12 (4 +
            ' 4, then 4 more).
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MMS_MHS", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = 4 + 4
                    oForm.SupportedModes += 4
                End If
            Else

            End If
            Set_FormData(oForm)
            oForm.Visible = True
        End If

    End Sub

    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)

        Dim _Dbdate As String = PublicClass.PublicFun.Get_NowDate(Connection)
        Dim _User As String = SboApplication.Company.UserName

        Dim oMatrix As SAPbouiCOM.Matrix '矩阵

        oMatrix = oForm.Items.Item("Mat1").Specific

        oForm.Freeze(True)
        PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_MHS", "Mat1", oForm)

        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocDate", oForm, _Dbdate, "@SJ_MHS", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, _User, "@SJ_MHS", "WL_XL")

        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub


End Class

End Namespace
