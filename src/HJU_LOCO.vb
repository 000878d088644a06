' Drives a document form whose header sits above a line matrix "Mat" bound to the data source
' "@SJ_LOCO1". It handles resize, choose-from-list, click and validate events, and the add, find,
' add-row, delete-row and close menus. Line edits keep one blank trailing row in the matrix. Row
' changes follow one pattern: flush the matrix to the data source, edit the records, then reload
' the matrix, so the two stay in step. Closing a document is a direct update of U_Status on
' "@SJ_LOCO". MenuEvent_FormCreate builds the form and sets its modes and defaults from the user's
' rights.
Imports PublicClass

Namespace MMS
''' <summary>
''' The two Overrides subs handle this form's item and menu events. The private subs are helpers
''' they call, and MenuEvent_FormCreate is the entry point that builds the form.
''' </summary>
Public Class HJU_LOCO
    Inherits BaseForm

    ''' <summary>
    ''' Nearly every branch acts only in the after-action pass (BeforeAction False), so none of them
    ''' cancels the platform's own handling.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(pVal.FormUID)

        Select Case pVal.EventType

            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                oForm = SboApplication.Forms.Item(FormUID)
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    ' Stretches the frame "RECT" so it ends 5 px past the matrix's right edge and
                    ' 10 px past its bottom. Example: RECT.Left 5, Mat.Left 10, Mat.Width 500
                    ' gives width 510, a right edge of 515 against the matrix's 510.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                End If

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oMatrix As SAPbouiCOM.Matrix
                Dim oDBS_D As SAPbouiCOM.DBDataSource
                '================================================================================================================================================
                If pVal.ItemUID = "LoptCode" Then
                    If pVal.BeforeAction = False Then
                        Try
                            ' Each field is filled in its own Try, so a value that cannot be read
                            ' or written leaves the other field still filled.
                            oForm.Items.Item("LoptCode").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try

                        Try
                            oForm.Items.Item("LoptName").Specific.string = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    If pVal.ItemUID = "Mat" Then
                        If pVal.BeforeAction = False Then
                            oMatrix = oForm.Items.Item("Mat").Specific
                            ' The matrix and this data source are both changed below, so every
                            ' change is flushed to the source or reloaded from it to keep them
                            ' matching.
                            oDBS_D = oForm.DataSources.DBDataSources.Item("@SJ_LOCO1")
                            If pVal.ColUID = "LomkCode" Then
                                Try
                                    ' Copies the chosen record's code and its province, city and
                                    ' country fields into the clicked row, each in its own Try.
                                    oMatrix.Columns.Item("LomkCode").Cells.Item(pVal.Row).Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("State").Cells.Item(pVal.Row).Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsProv", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("City").Cells.Item(pVal.Row).Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsCity", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    oMatrix.Columns.Item("Country").Cells.Item(pVal.Row).Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsCont", 0)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' If the last visible row now has a code, a new blank row is
                                    ' appended, so one empty row always waits at the end for
                                    ' input.
                                    If Trim(oMatrix.Columns.Item("LomkCode").Cells.Item(oMatrix.VisualRowCount).Specific.String) <> "" Then
                                        '--------------------------------------------------------
                                        oMatrix.AddRow(1)
                                    End If
                                Catch ex As Exception

                                End Try
                                ' The flush puts the matrix edits, including any new row, into the
                                ' data source before the cleanup works on its records.
                                oMatrix.FlushToDataSource()
                                Dim i As Integer = 0
                                If oDBS_D.Size > 1 Then
                                    ' Drops blank-code records except the last, and renumbers the
                                    ' rest with 1-based VisOrder. Example: codes A,"",B,"" become
                                    ' A,B,"" with VisOrder 1,2,3. The index only advances on a
                                    ' kept record, because a removal shifts the next record into
                                    ' the same index.
                                    While i < oDBS_D.Size
                                        If i <> oDBS_D.Size - 1 AndAlso Trim(oDBS_D.GetValue("U_LomkCode", i)) = "" Then
                                            oDBS_D.RemoveRecord(i)
                                        Else
                                            oDBS_D.SetValue("VisOrder", i, i + 1)
                                            oDBS_D.SetValue("LineId", i, "")
                                            i = i + 1
                                        End If
                                    End While
                                Else
                                    ' With exactly one record there is nothing to remove, so it
                                    ' only gets VisOrder 1 and an empty LineId.
                                    If oDBS_D.Size = 1 Then
                                        oDBS_D.SetValue("VisOrder", 0, 1)
                                        oDBS_D.SetValue("LineId", 0, "")
                                    End If
                                End If

                                oMatrix.LoadFromDataSource()
                            End If
                        End If
                    End If
                End If
                '=================================================================================================================================================================================
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' Folders F1 and F2 switch the form between pane levels 1 and 2.
                If pVal.ItemUID = "F1" Then
                    If pVal.BeforeAction = False Then
                        oForm.PaneLevel = 1
                    End If
                ElseIf pVal.ItemUID = "F2" Then
                    If pVal.BeforeAction = False Then
                        oForm.PaneLevel = 2
                    End If
                ElseIf pVal.ItemUID = "Mat" Then
                    If pVal.BeforeAction = False Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        Try
                            ' Selects only the clicked row, with no multi-select. The row chosen
                            ' here is the one Menu_AddRow later reads.
                            oMatrix.SelectRow(pVal.Row, True, False)
                        Catch ex As Exception

                        End Try

                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "Mat" Then
                        Dim oMatrix As SAPbouiCOM.Matrix
                        oMatrix = oForm.Items.Item("Mat").Specific
                        ' Typing a new code into the last row appends a blank row, as the
                        ' choose-from-list branch does.
                        If pVal.ColUID = "LomkCode" And pVal.ItemChanged = True Then
                            If pVal.Row = oMatrix.VisualRowCount Then
                                oMatrix.AddRow(1)
                            End If
                        End If

                    End If
                End If
        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        '==============================================================================================================
        If pVal.MenuUID = "1282" Then
            Menu_Add(pVal)

        ElseIf pVal.MenuUID = "1281" Then
            Menu_Find(pVal)

        ElseIf pVal.MenuUID = "1292" Then
            Menu_AddRow(pVal, BubbleEvent)

        ElseIf pVal.MenuUID = "1293" Then
            Menu_DelRow(pVal, BubbleEvent)

        ElseIf pVal.MenuUID = "1286" Then '关闭单据
            Dim SQLstring As String = ""
            '----------------------------------------
            If pVal.InnerEvent = False Then
                BubbleEvent = False
            End If

            If pVal.BeforeAction = True Then

                ' Closing is refused unless the form is in OK mode, that is a saved document with
                ' no pending edits.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                End If

                ' Single quotes in the entry are doubled before it is put in the SQL text. A
                ' returned row means the document already has status 'C'.
                SQLstring = "SELECT TOP 1 DocEntry FROM [@SJ_LOCO] WHERE DocEntry = '" + Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") + "' AND U_Status = 'C'"
                RecordSet = PublicFun.Get_DataRow(SQLstring, Connection, "")
                If RecordSet.Length > 0 Then
                    SboApplication.SetStatusBarMessage("当单据已经关闭，不允许重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' The user is asked to confirm. Declining cancels the event, and nothing is
                    ' written.
                    If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要关闭当前合同单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                        Try
                            oForm.Freeze(True)
                            Dim DocNum As String = Trim(oForm.Items.Item("DocNum").Specific.String)
                            Dim DocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.String)
                            ' Marks the document closed by setting U_Status to 'C' straight in the
                            ' table. Any exception only brings up the failure message.
                            SQLstring = "UPDATE [@SJ_LOCO]  SET U_Status = 'C' WHERE DocEntry = '" + Replace(DocEntry, "'", "''") + "' "
                            PublicFun.RecordSet(SQLstring, Connection, "")
                            SboApplication.SetStatusBarMessage("合同关闭成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage("关闭失败，稍后请核对单据状态!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Finally
                            ' The form is always unfrozen, and the menu commented as a refresh is
                            ' activated so the form shows the stored status.
                            oForm.Freeze(False)
                            '刷新窗体
                            SboApplication.ActivateMenuItem("1304")
                        End Try
                    Else
                        BubbleEvent = False
                    End If
                End If
            Else

            End If
        End If

    End Sub

    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm
            ' After Find, Add is enabled and Find disabled. Menu_Add does the reverse.
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.ActiveForm
            oForm.Freeze(True) 'must
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)

            oForm.Freeze(False) 'must
        End If
    End Sub
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        If pVal.BeforeAction = False Then
            Dim oMatrix As SAPbouiCOM.Matrix
            oMatrix = oForm.Items.Item("Mat").Specific
            oMatrix.FlushToDataSource()
            Dim iRow As Integer
            ' GetNextSelectedRow returns the 1-based visual row. Nothing is inserted unless a row
            ' is selected.
            iRow = oMatrix.GetNextSelectedRow

            If iRow > 0 Then
                Dim oDBS_D As SAPbouiCOM.DBDataSource
                oDBS_D = oForm.DataSources.DBDataSources.Item("@SJ_LOCO1")

                Try
                    ' InsertRecord takes a 0-based index, so inserting at iRow puts the blank
                    ' record just below the selected row. Example: with row 2 selected, the record
                    ' goes to index 2, which shows as row 3.
                    oForm.Freeze(True)
                    '插入数据
                    oDBS_D.InsertRecord(iRow)
                    '添加字段数据
                    oDBS_D.SetValue("U_LomkCode", iRow, "")
                    oDBS_D.SetValue("U_State", iRow, "")
                    oDBS_D.SetValue("U_City", iRow, "")
                    oDBS_D.SetValue("U_Country", iRow, "")
                    oDBS_D.SetValue("U_SecType", iRow, "")
                    ' Numeric columns are set to 0 and text columns to empty strings, so the new
                    ' line starts blank.
                    oDBS_D.SetValue("U_RangeFrom", iRow, 0)
                    oDBS_D.SetValue("U_RangeTo", iRow, 0)
                    oDBS_D.SetValue("U_Price", iRow, 0)
                    oDBS_D.SetValue("U_MinVote", iRow, 0)
                Catch ex As Exception

                Finally
                    oMatrix.LoadFromDataSource()
                    Try
                        ' Clicks the code cell of the new row, iRow + 1 in 1-based matrix rows, so
                        ' typing starts there.
                        oMatrix.Columns.Item("LomkCode").Cells.Item(iRow + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    Catch ex As Exception

                    End Try


                    ' Inserting a line in a saved document moves it to update mode, which enables
                    ' saving.
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End If

                    oForm.Freeze(False)
                End Try
            Else
                ' With no row selected, a status message is shown and the event is cancelled.
                SboApplication.SetStatusBarMessage("请先选中一行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
            End If
        Else

        End If
    End Sub
    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item("Mat").Specific
        If pVal.BeforeAction = True Then
            ' Before the delete the user must confirm. A refusal cancels it.
            If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then

            Else
                BubbleEvent = False
            End If
        Else
            ' In the after-action pass, trailing empty lines are trimmed and a single blank row is
            ' restored.
            Menu_Del_MatRow("@SJ_LOCO1", "Mat", oForm, "U_LomkCode")
        End If
    End Sub

    ''' <summary>
    ''' Builds the form from the embedded resource named by docFormXml. Work is done only in the
    ''' before-action pass.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New Xml.XmlDocument
        If pVal.BeforeAction = True Then

            oForm = PublicFun.FormCreate(SboApplication, _
                                         Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), _
                                         FormCount, "")

            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' A non-super user with form right "F" gets every mode and the default data. Super
                ' users get the same defaults.
                If PublicFun.Get_FormRight("HJU_LOCO", SboApplication.Company.UserName, Connection) = "F" Then

                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All '全模式
                    Set_FormData(oForm)

                Else

                    ' Any other right opens the form in OK mode with view and find modes only, and
                    ' no default data is filled.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View


                    oForm.SupportedModes = oForm.SupportedModes + SAPbouiCOM.BoAutoFormMode.afm_Find

                End If
            Else '超级用户
                Set_FormData(oForm)

            End If


            oForm.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Prepares a new document: one empty matrix row, the current user and the date in the header,
    ''' a filled shipping combo, and the first pane. Freeze is always released in Finally, and any
    ''' error is swallowed.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim strSQL As String = ""
        Try
            oForm.Freeze(True)
            oMatrix = oForm.Items.Item("Mat").Specific
            oMatrix.Clear()
            oMatrix.AddRow(1)

            PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
            PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")

            strSQL = "SELECT TrnspCode,TrnspName FROM OSHP WHERE U_Type = 'A'"
            ' The TrnspCode combo is filled from OSHP rows whose U_Type is 'A'.
            PublicFun.Set_ComboxValue(strSQL, oForm, "TrnspCode", Connection, "")


            ' Clicking F1 and setting PaneLevel 1 both show the first pane when the form opens.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1

        Catch ex As Exception

        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Trims trailing records whose key column equals sKeyValue, empty by default, and ensures the
    ''' matrix ends with exactly one such blank row. The sKeyCode2 and sKeyValue2 parameters are not
    ''' read.
    ''' </summary>
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, _
                                Optional ByVal sKeyValue As Object = "", _
                                Optional ByVal sKeyCode2 As Object = "", _
                                Optional ByVal sKeyValue2 As Object = "")

        Dim oDTL As SAPbouiCOM.DBDataSource
        oDTL = oForm.DataSources.DBDataSources.Item(DBSName)
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        oMatrix.FlushToDataSource()

        ' Removes trailing records while more than one remains and the last key matches. Example:
        ' keys A,B,"","" lose both blanks and stop at B. A single record is never removed.
        If oDTL.Size > 1 Then
            Do
                If Trim(oDTL.GetValue(sKeyCode, (oDTL.Size - 1))) = sKeyValue Then
                    oDTL.RemoveRecord(oDTL.Size - 1)
                End If
            Loop Until oDTL.Size = 1 Or Trim(oDTL.GetValue(sKeyCode, (oDTL.Size - 1))) <> sKeyValue
        End If

        oMatrix.LoadFromDataSource()

        ' An empty matrix gets one row, flushed back to the source. Otherwise a blank record is
        ' added at the end when the last key is filled, so A,B becomes A,B,"".
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        Else
            If Trim(oDTL.GetValue(sKeyCode, (oDTL.Size - 1))) <> "" Then
                oDTL.InsertRecord(oDTL.Size)
            End If
        End If

        oMatrix.LoadFromDataSource()

        ' A form in add mode stays in add mode. Any other mode becomes update mode, so the change
        ' can be saved.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If


    End Sub

End Class
End Namespace
