' Runs the SAP Business One vehicle document form and two grid picker forms that fill it.
' MenuEvent reacts after record navigation, create and find, and switches menus and header field
' editability to match the new form mode. MenuEvent_FormCreate builds the form from an embedded
' XML resource and sets its modes from the user's rights. Set_FormData resets the matrices and
' reloads combo boxes from the database. Each picker joins the selected plate numbers into
' U_CarNOs on the parent form, which it finds through Module_FormModuleHas keyed by its own UID,
' and removes that mapping when it closes.
Imports System.Xml
Imports System.Reflection
Namespace MMS
Partial Public Class MPS_UCAR : Inherits BaseForm

    ''' <summary>
    ''' Every branch acts only after the action, so the form is already in its new mode. Each one
    ''' freezes the form, sets the create and find menus, and changes fields only in the mode it
    ''' expects. Exceptions are swallowed, and Finally always unfreezes the form.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        ' After browsing, create and find are both enabled again, and DocNum and Status stay
        ' locked only when the record has landed in OK mode.
        If (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False Then '点击下一条记录("1288") 上一条("1289") 第一条("1290")  最后一条("1291")  
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True) '创建
                oForm.EnableMenu("1281", True) '查找
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    ' Focus moves to WL_XL first, so neither DocNum nor Status is the focused item
                    ' when it is disabled.
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try

        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            Try
                oForm.Freeze(True)
                ' While adding, create is turned off and find is turned on, and Set_FormData loads
                ' the defaults for the new document.
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1281", True)
                Set_FormData(oForm)
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = False
                    oForm.Items.Item("Status").Enabled = False
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        ElseIf pVal.MenuUID = "1281" And Not pVal.BeforeAction Then '查找
            Try
                oForm.Freeze(True)
                oForm.EnableMenu("1282", True)
                oForm.EnableMenu("1281", False)
                ' Only find mode opens DocNum and Status for input, so the user can search on
                ' them. The other branches lock them again.
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Items.Item("DocNum").Enabled = True
                    oForm.Items.Item("Status").Enabled = True
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' All the work happens in the before-action pass; the after pass does nothing. docFormXml must
    ''' name a resource embedded in this assembly.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXMLDoc As New Xml.XmlDocument
        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate(GlobalObject.SboApplication, Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "")
            ' Super users always get defaults. Other users with right "F" get every mode plus
            ' defaults. Any other right value opens the form in OK mode without defaults.
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_UCAR", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes holds flags, so += adds the Add flag to View and leaves
                    ' exactly those two modes.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Add
                End If
            Else
                Set_FormData(oForm)
            End If
            ' The report type works with LayoutKeyInfo, which supplies the DocEntry key when a
            ' layout is printed.
            oForm.ReportType = "A012"
            oForm.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Resets the form for a new document: it empties the matrices, sets CreateST from the user's
    ''' flag and refills both combo boxes. It also fills the user and date fields and shows the
    ''' first pane.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMat1 As SAPbouiCOM.Matrix
        Dim oMat2 As SAPbouiCOM.Matrix
        Dim sSql As String = ""

        Try
            oForm.Freeze(True)
            oMat1 = oForm.Items.Item("Mat1").Specific
            oMat2 = oForm.Items.Item("Mat2").Specific

            ' Mat2 is left with one empty row and flushed, so its data source matches what is on
            ' screen.
            oMat2.Clear()
            oMat2.AddRow(1)
            oMat2.FlushToDataSource()
            oMat2.AutoResizeColumns()
            oForm.Items.Item("130").Height = 2

            '确认是否控制生成配送
            sSql = "SELECT ISNULL(U_ProPost,'N') FROM OUSR WHERE USER_CODE = N'" & Replace(Trim(sSysUserName), "'", "''") & "' "
            RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
            If RecordSet.Length > 0 Then
                If Trim(RecordSet(0)(0)) = "N" Then
                    oForm.Items.Item("CreateST").Enabled = False
                Else
                    oForm.Items.Item("CreateST").Enabled = True
                End If
            End If

            '设置运输码为DataBase内容
            Dim oCombo1 As SAPbouiCOM.ComboBox
            oCombo1 = oForm.Items.Item("TrnspCode").Specific
            sSql = " select t0.TrnspCode,t0.TrnspName from OSHP t0 order by t0.TrnspCode "
            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            If RecordSet.Length > 0 Then
                ' Each removal takes index 0 because the remaining values shift down. The loop
                ' count is fixed at the start, so a list of 3 values is removed by three calls at
                ' index 0.
                For index = 0 To oCombo1.ValidValues.Count - 1
                    oCombo1.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
                ' A blank "-1" entry is added first, so Select(0) picks the blank. When OSHP has
                ' no rows, the blank is the only choice.
                oCombo1.ValidValues.Add("-1", "")
                For index = 0 To RecordSet.Length - 1
                    oCombo1.ValidValues.Add(RecordSet(index)(0), RecordSet(index)(1))
                Next
                oCombo1.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Else
                For index = 0 To oCombo1.ValidValues.Count - 1
                    oCombo1.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
                oCombo1.ValidValues.Add("-1", "")
            End If
            ' A row is added so that row 1 of column 3 exists and its combo box can be reached.
            ' The matrix is cleared again further down.
            If oMat1.VisualRowCount = 0 Then
                oMat1.AddRow(1)
            End If
            oCombo1 = oMat1.Columns(3).Cells(1).Specific

            ' Unlike the transport list, no blank entry is added here, and when @SJ_DOCT is empty
            ' the old values are left as they were.
            sSql = " select t0.Code,t0.Name from  [@SJ_DOCT] t0 order by t0.Code "

            RecordSet = PublicClass.PublicFun.RecordSet(sSql, Connection, "")
            If RecordSet.Length > 0 Then
                For index = 0 To oCombo1.ValidValues.Count - 1
                    oCombo1.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
                For index = 0 To RecordSet.Length - 1
                    oCombo1.ValidValues.Add(RecordSet(index)(0), RecordSet(index)(1))
                Next
                oCombo1.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If

            If oMat1.VisualRowCount > 0 Then
                oMat1.ClearRowData(1)
                oMat1.Clear()
            End If

            ' The transport combo shows only the name and hides the code.
            oForm.Items.Item("TrnspCode").Specific.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly

            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
            ' Clicking F1 and setting PaneLevel 1 makes sure the form opens on the first pane.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1
        Catch ex As Exception
        Finally
            ' Unfreeze and Update run even if a step above threw, but every step after the failing
            ' one is skipped without any message.
            oForm.Freeze(False)
            oForm.Update()
        End Try
    End Sub

    ''' <summary>
    ''' If the lookup fails, the error is swallowed and LayoutKey is left unset.
    ''' </summary>
    Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            BOInfo.LayoutKey = Trim(oForm.Items.Item("DocEntry").Specific.string)
        Catch ex As Exception
        End Try
    End Sub


End Class
''' <summary>
''' Grid picker that writes the chosen vehicles' plate numbers back to its parent form and closes
''' itself.
''' </summary>
Public Class MPS_UCAR_RT : Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim sql As String = ""
        Dim strMsg As String = ""
        Dim Matrix0030 As SAPbouiCOM.Matrix
        Dim sheetName As String = ""

        oForm = SboApplication.Forms.Item(FormUID)
        oGrid = oForm.Items.Item("Grid").Specific
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "Select" AndAlso Not pVal.BeforeAction Then
                    Dim oMatrixForm As SAPbouiCOM.Form
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim oDConsultant As SAPbouiCOM.DBDataSource
                    Dim oDSO_DOC1 As SAPbouiCOM.DBDataSource
                    Dim rowsSet As SAPbouiCOM.SelectedRows
                    Dim i As Integer
                    Dim SelectResult As String = ""
                    oGrid = oForm.Items.Item("Grid").Specific
                    ' Rows are read in the order the user picked them. GetDataTableRowIndex maps
                    ' each grid row to its data table row, so sorting the grid does not change
                    ' which plate is read.
                    rowsSet = oGrid.Rows.SelectedRows
                    If rowsSet.Count > 0 Then
                        For i = 0 To rowsSet.Count - 1
                            If Not i = rowsSet.Count - 1 Then
                                ' Each plate gets a leading space, and every plate except the last
                                ' gets a trailing comma. Picking A and then B gives " A, B".
                                SelectResult = SelectResult & " " & Trim(oGrid.DataTable.GetValue("车牌号码", oGrid.GetDataTableRowIndex(rowsSet.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & ","
                            Else
                                SelectResult = SelectResult & " " & Trim(oGrid.DataTable.GetValue("车牌号码", oGrid.GetDataTableRowIndex(rowsSet.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                            End If
                        Next
                        ' The parent form UID is looked up with this picker's UID as the key. The
                        ' mapping must exist before the user clicks Select.
                        oMatrixForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oMatrix = oMatrixForm.Items.Item("Mat1").Specific
                        i = 0
                        oDConsultant = oMatrixForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        oDSO_DOC1 = oMatrixForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                        Try
                            ' The list goes into row 0 of the parent's header data source. A
                            ' failure is ignored and the picker still closes.
                            oDSO_DOC1.SetValue("U_CarNOs", 0, SelectResult)
                        Catch ex As Exception
                        End Try
                        oForm.Close()
                    ElseIf rowsSet.Count = 0 Then
                        SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction Then
                    ' Before the picker closes, it removes the Form_ModuleHas entry keyed by the
                    ' parent UID and then its own mapping. The order matters because the parent
                    ' UID is read from the mapping before that mapping is removed.
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub
End Class
''' <summary>
''' Same flow as MPS_UCAR_RT: the selected plate numbers are joined into the parent's U_CarNOs, and
''' the mappings are removed on close.
''' </summary>
Public Class MPS_UCAR_SC : Inherits BaseForm
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim sql As String = ""
        Dim strMsg As String = ""
        Dim Matrix0030 As SAPbouiCOM.Matrix
        Dim sheetName As String = ""

        oForm = SboApplication.Forms.Item(FormUID)
        oGrid = oForm.Items.Item("Grid").Specific

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.ItemUID = "Select" AndAlso Not pVal.BeforeAction Then
                    Dim oMatrixForm As SAPbouiCOM.Form
                    Dim oMatrix As SAPbouiCOM.Matrix
                    Dim oDConsultant As SAPbouiCOM.DBDataSource
                    Dim oDSO_DOC1 As SAPbouiCOM.DBDataSource
                    Dim rowsSet As SAPbouiCOM.SelectedRows
                    Dim i As Integer
                    Dim SelectResult As String = ""
                    oGrid = oForm.Items.Item("Grid").Specific
                    rowsSet = oGrid.Rows.SelectedRows
                    If rowsSet.Count > 0 Then
                        For i = 0 To rowsSet.Count - 1
                            If Not i = rowsSet.Count - 1 Then
                                ' The list format is the same as the other picker's: a leading
                                ' space on each plate and commas between plates.
                                SelectResult = SelectResult & " " & Trim(oGrid.DataTable.GetValue("车牌号码", oGrid.GetDataTableRowIndex(rowsSet.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))) & ","
                            Else
                                SelectResult = SelectResult & " " & Trim(oGrid.DataTable.GetValue("车牌号码", oGrid.GetDataTableRowIndex(rowsSet.Item(i, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
                            End If
                        Next
                        oMatrixForm = SboApplication.Forms.Item(Module_FormModuleHas(pVal.FormUID))
                        oMatrix = oMatrixForm.Items.Item("Mat1").Specific
                        i = 0
                        oDConsultant = oMatrixForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR1")
                        oDSO_DOC1 = oMatrixForm.DataSources.DBDataSources.Item("@SJ_MMSUCAR")
                        Try
                            oDSO_DOC1.SetValue("U_CarNOs", 0, SelectResult)
                        Catch ex As Exception
                        End Try
                        oForm.Close()
                    ElseIf rowsSet.Count = 0 Then
                        SboApplication.SetStatusBarMessage("请选择数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                If pVal.BeforeAction Then
                    If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                        ' The parent entry is removed before this form's own mapping, because its
                        ' key is read through that mapping.
                        Form_ModuleHas.Remove(Module_FormModuleHas(pVal.FormUID).ToString)
                        Module_FormModuleHas.Remove(pVal.FormUID)
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' The override is empty, so this picker reacts to no menu events.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

End Class
End Namespace
