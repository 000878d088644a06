' Handles a SAP Business One form whose header sits in @SJ_QC0 and whose inspection lines sit in
' @SJ_QC01, shown in matrix Mat1. ItemEvent fills header and line cells from choose-from-list
' picks, checks the lines before Add or Update, and copies an existing document's lines into a new
' one. MenuEvent handles the row-add menu and the new-document menu. MenuEvent_FormCreate builds
' the form and applies user rights. Set_FormData supplies the defaults, and it runs at form
' creation, after a successful Add and on menu 1282; Copy relies on that last path to reset the
' form before it loads the lines.
Imports SAPbouiCOM

Namespace MMS
Public Class RL_QC0
    Inherits BaseForm

    ''' <summary>
    ''' Receives the DocNum shown on the form when Copy is clicked in OK mode, captured before the
    ''' click is processed.
    ''' </summary>
    Public sRoutCode As String 'Movement Type

#Region "Form Event"

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Runs only after a successful Add while the form is still in Add mode, so the
                    ' next blank document gets its defaults again.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_FormData(oForm)
                    End If
                    '----------------------------------------------------
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' The matrix is fetched for every choose-from-list event, including the header
                    ' ItemCode pick, which does not use it.
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                    If pVal.BeforeAction = False Then
                        '抽检项目
                        If pVal.ItemUID = "ItemCode" Then
                            Try
                                ' Each target gets its own Try, so if one field is missing from
                                ' the chosen record, the other fields are still filled; failures
                                ' are silently ignored.
                                oForm.Items().Item("ItemCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oForm.Items().Item("ItemName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                            Catch ex As Exception

                            End Try
                        End If
                        '抽检项目
                        If pVal.ItemUID = "Mat1" And pVal.ColUID = "DetePro" Then
                            '特性
                            Try
                                ' The chosen record's Code, Name, U_InspeType, U_IsKeyPro,
                                ' U_Remark, U_FieldType and U_Default fill the cells of the row
                                ' the list was opened from.
                                oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            '明细项目
                            Try
                                oMatrix.Columns.Item("DeteName").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                oMatrix.Columns.Item("DeteType").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_InspeType", 0)
                            Catch ex As Exception

                            End Try

                            '关键数据
                            Try
                                ' Only a trimmed "Y" ticks the key-data box; any other value,
                                ' including empty, clears it.
                                If Trim(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_IsKeyPro", 0)) = "Y" Then
                                    oMatrix.Columns.Item("IsKeyPro").Cells.Item(pVal.Row).Specific.checked = True
                                Else
                                    oMatrix.Columns.Item("IsKeyPro").Cells.Item(pVal.Row).Specific.checked = False
                                End If
                            Catch ex As Exception

                            End Try
                            '描述.
                            Try
                                oMatrix.Columns.Item("DeteDesc").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Remark", 0)
                            Catch ex As Exception

                            End Try
                            '字段类型.
                            Try
                                ' The field-type cell is a combo selected by value; if the value
                                ' is not among its entries, the exception is swallowed and the
                                ' cell keeps its earlier selection.
                                oMatrix.Columns.Item("FieldType").Cells.Item(pVal.Row).Specific.Select(PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_FieldType", 0), SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch ex As Exception

                            End Try
                            '默认值.
                            Try
                                oMatrix.Columns.Item("Default").Cells.Item(pVal.Row).Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_Default", 0)
                            Catch ex As Exception

                            End Try
                            '新加行
                            Try
                                ' When the picked row now has a code, the matrix is flushed to the
                                ' data source before AddRow so typed values are kept, then one row
                                ' is appended and cleared. This happens whichever row was picked,
                                ' not only the last.
                                If oMatrix.VisualRowCount > 0 Then
                                    If Trim(oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Specific.string) <> "" Then
                                        oMatrix.FlushToDataSource()
                                        oMatrix.AddRow(1)
                                        oMatrix.ClearRowData(oMatrix.VisualRowCount)
                                    End If
                                End If
                            Catch ex As Exception

                            Finally
                                ' In Finally, focus returns to the picked row's DetePro cell even
                                ' if adding the row failed.
                                oMatrix.Columns.Item("DetePro").Cells.Item(pVal.Row).Click(BoCellClickType.ct_Regular)

                            End Try
                        End If
                    End If
                    '--------------------------------------------------
                    '增加在单击前对数据校验
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    If pVal.BeforeAction = True Then
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                            '判断明细行中的数据
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_QC0")
                            ' Freezing around the shared row clean-up keeps the matrix from
                            ' redrawing while rows are removed.
                            oForm.Freeze(True)
                            Call PublicClass.PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_QC01", oForm, "U_DetePro", "", "", "")
                            oForm.Freeze(False)
                            Dim oMatrix As SAPbouiCOM.Matrix
                            oMatrix = oForm.Items.Item("Mat1").Specific
                            '增加一个判断，如果只有一行为空的话，系统提示不充许添加空数据。
                            If oMatrix.VisualRowCount = 1 Then
                                If oMatrix.Columns.Item("DetePro").Cells.Item(1).Specific.string = "" Then
                                    SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                            '复制行
                        ElseIf pVal.ItemUID = "Copy" And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            ' Before the click is processed, in OK mode, the current document
                            ' number is stored in sRoutCode.
                            sRoutCode = oForm.Items.Item("DocNum").Specific.string
                        End If
                    ElseIf pVal.BeforeAction = False Then
                        If pVal.ItemUID = "Copy" Then
                            ' Copy proceeds only from OK mode, meaning a saved document is
                            ' displayed; otherwise a message is shown and the handler returns.
                            If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                SboApplication.SetStatusBarMessage("请在确定模式下进行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            Dim oDBDataSource As SAPbouiCOM.DBDataSource
                            Dim strDocNum As String
                            ' DocEntry is read before menu 1282 switches the form to a new document,
                            ' because MenuEvent then runs Set_FormData on it and the header no
                            ' longer shows the source template.
                            strDocNum = Trim(oForm.DataSources.DBDataSources.Item("@SJ_QC0").GetValue("DocEntry", 0))

                            ' Menu 1282 switches the form to a new document.
                            SboApplication.ActivateMenuItem(1282)

                            oDBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_QC01")
                            Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
                            '将行清空
                            oMatrix.Clear()
                            oDBDataSource.Clear()
                            Dim strSQL As String
                            ' isnull turns NULL columns into empty strings before they reach
                            ' SetValue. U_IsKeyPro is not in the column list, so that flag is not
                            ' carried over; the key's single quotes are doubled to keep the string
                            ' literal closed.
                            strSQL = "SELECT  isnull(U_DetePro,'') U_DetePro, isnull(U_DeteName,'') U_DeteName,isnull(U_DeteType,'') U_DeteType,isnull(U_DeteDesc,'') U_DeteDesc,isnull(U_Default,'') U_Default,isnull(U_FieldType,'') U_FieldType,isnull(U_Remark,'') U_Remark" & vbLf _
                                & " FROM  [@SJ_QC01] where DocEntry='" & Replace(strDocNum, "'", "''") & "' "
                            RecordSet = PublicClass.PublicFun.RecordSet(strSQL, Connection, "")
                            If RecordSet.Length > 0 Then
                                For i As Integer = 0 To RecordSet.Length - 1
                                    ' Each record is inserted at index i and then filled. For
                                    ' example, three source lines become records 0, 1 and 2 and
                                    ' show as matrix rows 1 to 3, with no blank trailing row.
                                    oDBDataSource.InsertRecord(i)
                                    oDBDataSource.SetValue("U_DetePro", i, RecordSet(i)("U_DetePro"))
                                    oDBDataSource.SetValue("U_DeteName", i, RecordSet(i)("U_DeteName"))
                                    oDBDataSource.SetValue("U_DeteType", i, RecordSet(i)("U_DeteType"))
                                    oDBDataSource.SetValue("U_DeteDesc", i, RecordSet(i)("U_DeteDesc"))
                                    oDBDataSource.SetValue("U_FieldType", i, RecordSet(i)("U_FieldType"))
                                    oDBDataSource.SetValue("U_Default", i, RecordSet(i)("U_Default"))
                                    oDBDataSource.SetValue("U_Remark", i, RecordSet(i)("U_Remark"))
                                Next

                                '行设置
                                oMatrix.LoadFromDataSource()
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any error is shown as its full text on the status bar; BubbleEvent is left as it
            ' was.
            GlobalObject.SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' The active form is used instead of a form UID, so the handler works on whatever form is
        ' in front when the menu fires.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        If pVal.MenuUID = "6913" Then
            If pVal.BeforeAction = True Then
                ' For menu 6913, the shared helper is called before the menu action runs.
                Call PublicClass.PublicFun.Hide_UFormItem(SboApplication, oForm)
            End If
        End If

        '增加行
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm
            ' Row-add menu: after the action, the shared helper adds a line to Mat1 backed by
            ' @SJ_QC01, passing DetePro as the column argument.
            Call PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_QC01", "Mat1", oForm, "DetePro", "")
            '增加（新建）
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
            oForm = SboApplication.Forms.ActiveForm
            ' New document: after the form switches, the defaults are reapplied; Copy also depends
            ' on this.
            Call Set_FormData(oForm)
        End If
    End Sub

#End Region

#Region "Form Modificaiton "

    ''' <summary>
    ''' Work happens only in the before-action phase. The form is built from the embedded resource
    ''' named by docFormXml, then non-superusers are limited by their form right.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = PublicClass.PublicFun.FormCreate_AddFields(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            '权限控制
            If Not PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) Then
                ' Right "F" allows all modes. Any other result forces OK mode with view-only
                ' support plus the added flag 4.
                If PublicClass.PublicFun.Get_FormRight("RL_QC0", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                Else
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            End If
            '默认值.
            Call Set_FormData(oForm)

            ' The form is made visible only after the defaults are set.
            oForm.Visible = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Fills the defaults: header print date and user, a reset line matrix, and the item-group
    ''' combo.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim strDocDate, strUserSign As String

        ' The date comes from the connection's helper rather than being computed here, and the
        ' login name is used as the document user.
        strDocDate = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        strUserSign = GlobalObject.SboApplication.Company.UserName
        Dim strSQL As String
        oForm.Freeze(True)
        PublicClass.PublicFun.Set_ItemValue_DBS("U_PrtDate", oForm, strDocDate, "@SJ_QC0", "WL_XL")
        PublicClass.PublicFun.Set_ItemValue_DBS("U_DocUser", oForm, strUserSign, "@SJ_QC0", "WL_XL")
        ' The shared helper receives the line table and Mat1 before the combo is rebuilt.
        Call PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_QC01", "Mat1", oForm)

        strSQL = " SELECT ItmsGrpCod ,ItmsGrpNam FROM OITB "
        GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(strSQL, GlobalObject.Connection, "")
        If GlobalObject.RecordSet.Length > 0 Then
            '源单据
            Dim oCombo As SAPbouiCOM.ComboBox
            Dim i As Integer
            oCombo = oForm.Items.Item("InspeGrop").Specific
            ' Count is read once at loop start, and index 0 is removed that many times because
            ' each removal shifts the rest down; for example, three entries mean three removals of
            ' index 0.
            For i = 0 To oCombo.ValidValues.Count - 1
                oCombo.ValidValues.Remove(0, BoSearchKey.psk_Index)
            Next
            ' Each OITB row adds its group code as the value and its group name as the
            ' description; the first entry is then selected. If OITB returns no rows, the combo
            ' keeps its previous entries.
            For i = 0 To GlobalObject.RecordSet.Length - 1
                oCombo.ValidValues.Add(GlobalObject.RecordSet(i)(0), GlobalObject.RecordSet(i)(1))
            Next
            oCombo.Select(0, BoSearchKey.psk_Index)
        End If


        oForm.Freeze(False)
    End Sub
End Class
End Namespace
