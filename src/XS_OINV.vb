' Drives an SAP Business One UI form whose header is bound to @SJ_OINV and whose Mat1 matrix is
' bound to @SJ_OINV1, where lines can be ticked to total their PayTotal and Total into PaySum and
' TotalSum. MenuEvent_FormCreate builds the form, sets the allowed modes from the user's rights
' and fills defaults through Set_FormData. ItemEvent handles recalculation, save checks, opening a
' child selection form, approval and cancellation. After a record loads, FormDataEvent locks or
' unlocks the form from the Status combo. Form_ModuleHas and Module_FormModuleHas map a parent
' form to its open child form and back.
Imports System.Xml
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports PublicClass.PublicFun

Namespace MMS
''' <summary>
''' Form handler that plugs into the BaseForm event dispatch by overriding ItemEvent and MenuEvent;
''' the remaining public subs are called by name from elsewhere.
''' </summary>
Public Class XS_OINV
    Inherits BaseForm

    ''' <summary>
    ''' Routes item events by type and phase (before or after the action); any exception inside the
    ''' Try is shown in the status bar instead of being raised to the caller.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form
        Dim strSQL As String

        oForm = SboApplication.Forms.Item(FormUID)
        ' While this form has an open child selection form registered in Form_ModuleHas, every
        ' event on it is cancelled and focus moves to the child, so the parent cannot be edited
        ' until the child is gone.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Try

            Select Case pVal.EventType

                Case BoEventTypes.et_VALIDATE
                    If pVal.BeforeAction = False Then
                        ' Only after a real edit of a PayTotal cell; the same totals are also
                        ' rebuilt when a Select checkbox is clicked, so both paths must stay in
                        ' step.
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "PayTotal" And pVal.ItemChanged = True Then
                            Dim oMatrix As Matrix
                            Dim PayTotal As Double
                            Dim Total As Double
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oForm.Freeze(True)
                            Try
                            PayTotal = 0 : Total = 0
                            ' Sums only ticked rows. For example, row 1 ticked with 100/150, row 2
                            ' unticked and row 3 ticked with 50/80 give PaySum 150 and TotalSum
                            ' 230. A blank numeric cell cannot be converted to Double and ends up
                            ' in the outer Catch.
                            For intRow As Integer = 1 To oMatrix.RowCount Step 1
                                If oMatrix.Columns.Item("Select").Cells.Item(intRow).Specific.Checked = True Then
                                    PayTotal = PayTotal + oMatrix.Columns.Item("PayTotal").Cells.Item(intRow).Specific.string
                                    Total = Total + oMatrix.Columns.Item("Total").Cells.Item(intRow).Specific.string
                                End If
                            Next
                            oForm.Items.Item("PaySum").Specific.string = PayTotal
                            oForm.Items.Item("TotalSum").Specific.string = Total
                            Finally
                                ' The Finally releases the freeze even when a cell conversion
                                ' fails, so the form does not stay frozen.
                                oForm.Freeze(False)
                            End Try
                        End If
                    End If

                Case BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        ' Runs before the Add/Update button (item 1) acts, so setting BubbleEvent
                        ' to False here stops the save.
                        If pVal.ItemUID = "1" And (oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            Menu_Del_MatErrRow("Mat1", "@SJ_OINV1", oForm, "U_ItemCode")
                            Dim Mat As Matrix
                            Mat = oForm.Items.Item("Mat1").Specific
                            ' After the clean-up call, a single visible row with a blank item code
                            ' means no real lines exist, so the save is refused; the freeze is
                            ' released before leaving because the later release is skipped.
                            If Mat.VisualRowCount = 1 And Mat.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                            oForm.Freeze(False)
                        End If

                    Else
                        ' Opening the child selection form needs a customer code, which is copied
                        ' into the child so it can filter by it.
                        If pVal.ItemUID = "Copy" Then
                            Dim CardCode As String
                            CardCode = Trim(oForm.Items.Item("CardCode").Specific.string)
                            If CardCode = "" Then
                                SboApplication.SetStatusBarMessage("先选择客户代码!", BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' oForm now points to the new child form. Both maps are filled so the
                            ' parent is blocked (see the check at the top of ItemEvent) and the
                            ' child can find its parent; adding a key already present throws.
                            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.销售对账_选择.xml"), FormCount, "")
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            oForm.Items.Item("CardCode").Specific.String = CardCode
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "Select" Then
                            Dim oMatrix As Matrix
                            Dim PayTotal As Double
                            Dim Total As Double
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            oForm.Freeze(True)
                            Try
                            PayTotal = 0 : Total = 0
                            For intRow As Integer = 1 To oMatrix.RowCount Step 1
                                If oMatrix.Columns.Item("Select").Cells.Item(intRow).Specific.Checked = True Then
                                    PayTotal = PayTotal + oMatrix.Columns.Item("PayTotal").Cells.Item(intRow).Specific.string
                                    Total = Total + oMatrix.Columns.Item("Total").Cells.Item(intRow).Specific.string
                                End If
                            Next
                            oForm.Items.Item("PaySum").Specific.string = PayTotal
                            oForm.Items.Item("TotalSum").Specific.string = Total
                            Finally
                                oForm.Freeze(False)
                            End Try
                        ElseIf pVal.ItemUID = "App" Then
                            ' Approval only works on a saved, unchanged record (OK mode), and
                            ' never on one already approved (R) or cancelled (C). This keeps the
                            ' same amounts from being added twice.
                            If Not oForm.Mode = BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim DBS As DBDataSource
                            DBS = oForm.DataSources.DBDataSources.Item("@SJ_OINV")
                            If Trim(DBS.GetValue("U_Status", 0)) = "R" Then
                                SboApplication.SetStatusBarMessage("对账单已批准,无法执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            ElseIf Trim(DBS.GetValue("U_Status", 0)) = "C" Then
                                SboApplication.SetStatusBarMessage("对账单已取消,无法执行此操作!", BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            oForm.Freeze(True)
                            Try
                            ' Batch of two UPDATEs sent in one call. Each ticked line of this
                            ' document, but only while its header status is still P, adds its
                            ' PayTotal to U_PayTotal on the matching DLN1 row, and a null
                            ' U_PayTotal counts as 0. Rows match on a 'DocEntry*LineNum' string,
                            ' so U_SalNum 12 with U_SalLine 0 hits the DLN1 row with DocEntry 12
                            ' and LineNum 0, whose value goes from 40 to 40 + PayTotal. DocNum
                            ' quotes are doubled before being embedded.
                            strSQL = "	update [DLN1] set U_PayTotal =Isnull(U_PayTotal,0) + t2.PayTotal  " & vbNewLine _
                                    & "	from [DLN1] t1   " & vbNewLine _
                                    & "		Right join (select cast(t2.U_SalNum  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_PayTotal  PayTotal " & vbNewLine _
                                    & "					from [@SJ_OINV] t1 left join [@SJ_OINV1]  t2 on t1.DocEntry = t2.DocEntry  " & vbNewLine _
                                    & "					where t1.DocNum = '" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & vbCrLf _
                                    & "					) t2   " & vbCrLf _
                                    & "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & vbCrLf
                            ' Same update against RDN1, keyed by U_THDoc instead of U_SalNum
                            ' together with the same U_SalLine.
                            strSQL = strSQL & "	update [RDN1] set U_PayTotal =Isnull(U_PayTotal,0) + t2.PayTotal  " & vbNewLine _
                                    & "	from [RDN1] t1   " & vbNewLine _
                                    & "		Right join (select cast(t2.U_THDoc  as nvarchar(10)) + '*' + CAST(t2.U_SalLine  as nvarchar(10)) Doc, t2.U_PayTotal  PayTotal " & vbNewLine _
                                    & "					from [@SJ_OINV] t1 left join [@SJ_OINV1]  t2 on t1.DocEntry = t2.DocEntry  " & vbNewLine _
                                    & "					where t1.DocNum = '" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "' and t1.U_Status = 'P' and t2.U_Select = 'Y'  " & vbCrLf _
                                    & "					) t2   " & vbCrLf _
                                    & "		on cast(t1.DocEntry  as nvarchar(10)) + '*' + CAST(t1.LineNum  as nvarchar(10)) = t2.Doc  " & vbCrLf
                            Get_DataRow(strSQL, Connection, "")
                            oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                            ' Switching to update mode and clicking item 1 saves the form; the
                            ' controls are then locked and the action buttons hidden, as
                            ' FormDataEvent does for status R.
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                            oForm.Items.Item("CardCode").Enabled = False
                            oForm.Items.Item("CardName").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            ' The status is set to R only after the line updates. If it were set
                            ' first, their U_Status = 'P' filter would match nothing and no
                            ' amounts would be posted.
                            strSQL = " update [@SJ_OINV] set U_Status = 'R' where DocNum = '" & Replace(oForm.Items.Item("DocNum").Specific.string, "'", "''") & "'" & vbCrLf
                            Get_DataRow(strSQL, Connection, "")
                            Finally
                                oForm.Freeze(False)
                            End Try
                            SboApplication.MessageBox("对账完毕!")
                        ElseIf pVal.ItemUID = "Cancel" Then
                            oForm.Freeze(True)
                            ' Cancellation writes C into the bound header data source and saves it
                            ' through the same mode switch and item 1 click, then locks the form
                            ' like an approved one.
                            Set_ItemValue_DBS("U_Status", oForm, "C", "@SJ_OINV")
                            oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                            oForm.Items.Item("1").Click(BoCellClickType.ct_Regular)
                            oForm.Items.Item("CardCode").Enabled = False
                            oForm.Items.Item("CardName").Enabled = False
                            oForm.Items.Item("Mat1").Enabled = False
                            oForm.Items.Item("App").Visible = False
                            oForm.Items.Item("Cancel").Visible = False
                            oForm.Items.Item("Copy").Visible = False
                            oForm.Freeze(False)
                        End If
                    End If

                ' Handled after the list closes, when the chosen values are available.
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "CardCode" Then
                            ' A failed or empty selection is ignored, and CardName is then looked
                            ' up from whatever CardCode already holds.
                            Try
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode")
                            Catch ex As Exception

                            End Try
                            oForm.Items.Item("CardName").Specific.string = Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)
                        ElseIf pVal.ItemUID = "Mat1" And pVal.ColUID = "ItemCode" Then
                            Dim Mat As Matrix
                            Mat = oForm.Items.Item("Mat1").Specific
                            Try
                                ' Same pattern per matrix row: pVal.Row picks the cell, and
                                ' ItemName is refreshed from the item code left in that row.
                                Mat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode")
                            Catch ex As Exception

                            End Try
                            Mat.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string = Get_ItemName(Mat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string, Connection)
                        End If
                    End If
            End Select

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)

        End Try
    End Sub

    ''' <summary>
    ''' Works on the active form, not a UID from the event, so it assumes that form is this one.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            ' After the new-document menu action, defaults and editability are restored, Copy is
            ' shown for pulling lines, and App stays hidden until a saved record is loaded.
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.Freeze(True)
                Set_FormData(oForm)
                App_ItemStatus(True, oForm)
                oForm.Items.Item("Copy").Visible = True
                oForm.Items.Item("App").Visible = False
                oForm.Freeze(False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' Adds a Mat1 row bound to @SJ_OINV1, passing ItemCode as the key column.
                Menu_Add_MatrixRow("@SJ_OINV1", "Mat1", oForm, "ItemCode")
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only the before-action phase builds the form from the named embedded XML resource; most
    ''' locals declared here are not used.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim EventFilters As New SAPbouiCOM.EventFilters
        Dim EventFilter As SAPbouiCOM.EventFilter
        Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
        Dim oCons As SAPbouiCOM.Conditions
        Dim oCon As SAPbouiCOM.Condition
        Dim oCFL As SAPbouiCOM.ChooseFromList
        Dim oForm As SAPbouiCOM.Form
        Dim Items As SAPbouiCOM.Item
        Dim Item As SAPbouiCOM.Item
        Dim oStatic As SAPbouiCOM.StaticText
        Dim oEdit As SAPbouiCOM.EditText
        Dim oFolder As SAPbouiCOM.Folder
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oCheck As SAPbouiCOM.CheckBox
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oColumn As SAPbouiCOM.Column
        Dim DocType As String
        Dim oRec As SAPbobsCOM.Recordset

        Dim xmldoc As XmlDocument

        Dim xmlnod1 As XmlNode
        Dim xmlnod2 As XmlNode
        Dim xmlnod3 As XmlNode
        Dim xmlele As XmlElement
        Dim sql As String
        Dim i As Integer

        xmldoc = New XmlDocument

        If pVal.BeforeAction = True Then
            oForm = FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, "")
            ' Super users keep the modes defined by the form XML. Others with right "F" get
            ' SupportedModes 15, and everyone else is limited to OK mode.
            If Not Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                If Get_FormRight("XS_OINV", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = 15
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_Ok
                End If
            End If
            Set_FormData(oForm)
            oForm.Visible = True
        End If

    End Sub

    Private Sub Set_FormData(ByVal oForm As Form)
        Dim Mat As Matrix
        Dim SQL As String
        Dim DBataSource As SAPbouiCOM.DBDataSource
        Dim Today As String
        Dim UserName As String
        Today = Get_NowDate(Connection)
        UserName = SboApplication.Company.UserName
        Mat = oForm.Items.Item("Mat1").Specific
        oForm.Freeze(True)
        Set_ItemValue_DBS("U_DocDate", oForm, Today, "@SJ_OINV")
        Set_ItemValue_DBS("U_User", oForm, UserName, "@SJ_OINV")
        Menu_Add_MatrixRest("@SJ_OINV1", "Mat1", oForm)
        oForm.Items.Item("App").Visible = False
        Mat.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Runs after a record is loaded or saved and sets the controls from the Status combo. R or C
    ''' locks the fields and hides every action button. Any other status leaves editing open and
    ''' offers App and Cancel. Copy is hidden in both cases.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Items.Item("Status").Specific.selected.value = "R" Or oForm.Items.Item("Status").Specific.selected.value = "C" Then
                App_ItemStatus(False, oForm)
                oForm.Items.Item("App").Visible = False
                oForm.Items.Item("Cancel").Visible = False
                oForm.Items.Item("Copy").Visible = False
            Else
                App_ItemStatus(True, oForm)
                oForm.Items.Item("App").Visible = True
                oForm.Items.Item("Cancel").Visible = True
                oForm.Items.Item("Copy").Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the customer fields and the matrix together, under its own freeze, so
    ''' callers only need one flag.
    ''' </summary>
    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As Form)
        oForm.Freeze(True)
        oForm.Items.Item("CardCode").Enabled = bBoolean
        oForm.Items.Item("CardName").Enabled = bBoolean
        oForm.Items.Item("Mat1").Enabled = bBoolean
        oForm.Freeze(False)
    End Sub


End Class
End Namespace
