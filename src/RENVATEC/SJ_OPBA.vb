' Drives one add-on document form whose header table is @SJ_OPBA and whose line matrix Mat1 is
' bound to @SJ_OPBA1, with one batch code per line. MenuEvent_FormCreate builds the form from an
' embedded XML resource, checks the user's rights and, for full-rights users, calls Set_FormData
' to fill in defaults. ItemEvent keeps a blank row at the end of the matrix, blocks saving an
' empty matrix and fills batch codes when CreBNum is pressed. FormDataEvent resets the defaults
' after each data operation. All handlers share the form through SboApplication, and the
' Form_ModuleHas and Module_FormModuleHas maps link this form to another form it is tied to.
Imports PublicClass
Namespace RENVATEC
Public Class SJ_OPBA
    Inherits BaseForm
    Private sItemID As String = ""

    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim mForm As SAPbouiCOM.Form
        Dim strSQL As String
        Dim oMat1, oMat2 As SAPbouiCOM.Matrix
        mForm = SboApplication.Forms.Item(FormUID)

        '彈離非模組screen
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
            Exit Sub
        End If

        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS   '---LOST_FOCUS事件
                    oMat1 = mForm.Items.Item("Mat1").Specific
                    If pVal.Before_Action = False Then
                        Dim iRowCount As Integer = oMat1.VisualRowCount '取得行數
                        ' Only leaving the Batch cell of the last visible row counts, and only
                        ' when it holds a value, so one blank entry row stays at the end of the
                        ' matrix.
                        If pVal.ColUID = "Batch" And pVal.ItemUID = "Mat1" And pVal.Row = oMat1.VisualRowCount Then
                            If oMat1.Columns.Item("Batch").Cells.Item(pVal.Row).Specific.string <> "" Then
                                Call PublicFun.Menu_Add_MatrixRow("@SJ_OPBA1", "Mat1", mForm, "Batch", "")
                            End If


                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CLICK   '---CLICK 事件
                    If pVal.BeforeAction = True Then
                        ' Before a save in add or update mode, rows with an invalid U_Batch are
                        ' removed first; if only a single blank row is left, the save is
                        ' cancelled.
                        If pVal.ItemUID = "1" And (mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            mForm.Freeze(True)
                            Call PublicFun.Menu_Del_MatErrRow("Mat1", "@SJ_OPBA1", mForm, "U_Batch", "", "", "")
                            oMat1 = mForm.Items.Item("Mat1").Specific
                            If oMat1.VisualRowCount = 1 And oMat1.Columns.Item("Batch").Cells.Item(1).Specific.string = "" Then
                                SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                ' The freeze has to be released on this early exit as well, or the
                                ' form stays frozen.
                                mForm.Freeze(False)
                                Exit Sub
                            End If
                            mForm.Freeze(False)
                        End If
                    Else
                        If pVal.BeforeAction = False Then
                            If pVal.ItemUID = "CreBNum" Then
                                '新增時補批號
                                Dim mMode As String = ""
                                Dim mBatchNum As Integer
                                ' The mode is captured before the cells are edited, because
                                ' writing to cells of an OK-mode form moves it to update mode.
                                If mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    mMode = "Add"
                                End If
                                mForm.Freeze(True)

                                Try
                                    ' Finds today's highest batch suffix (the last three
                                    ' characters of U_Batch) from today's yyyymmdd prefix, adds
                                    ' 1000 and skips rows of documents whose U_ChkPDoc equals this
                                    ' form's ChkPDoc. That way a document being renumbered does
                                    ' not count its own batches. Quotes in ChkPDoc are doubled so
                                    ' the value stays inside the SQL literal.
                                    strSQL = "select  convert(nvarchar(10),getdate() ,112) Batch, Isnull(Right(max(U_Batch),3),0)+1000 Num 
                                from [@SJ_OPBA1] t0 left join [@SJ_OPBA] t1 on t0.DocEntry=t1.DocEntry 
                                where left(U_Batch,8) =  convert(nvarchar(10),getdate() ,112)
                                and U_ChkPDoc <> '" & Replace(CStr(mForm.Items.Item("ChkPDoc").Specific.string), "'", "''") & "'"
                                    GlobalObject.RecordSet = PublicFun.Get_DataRow(strSQL, Connection, "")
                                    oMat1 = mForm.Items.Item("Mat1").Specific
                                    ' An aggregate query with no GROUP BY returns one row even
                                    ' when nothing matches, and Isnull then makes Num equal
                                    ' 0+1000. In that case the first line gets suffix 001.
                                    If GlobalObject.RecordSet.Length > 0 Then
                                        mBatchNum = GlobalObject.RecordSet(0).Item("Num")
                                        ' Each visible row gets the next number, and Right keeps
                                        ' its last three digits. For example, if today's highest
                                        ' suffix is 005, Num is 1005, so rows 1 and 2 receive
                                        ' today's date followed by 006 and 007.
                                        For i As Integer = 1 To oMat1.VisualRowCount
                                            mBatchNum = mBatchNum + 1
                                            oMat1.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(mBatchNum, 3)
                                        Next
                                    Else
                                        If GlobalObject.RecordSet.Length = 0 Then
                                            mBatchNum = 1000
                                            For i As Integer = 1 To oMat1.VisualRowCount
                                                mBatchNum = mBatchNum + 1
                                                strSQL = "select  convert(nvarchar(10),getdate() ,112) BATCH"
                                                GlobalObject.RecordSet = PublicFun.Get_DataRow(strSQL, Connection, "")
                                                oMat1.Columns.Item("Batch").Cells.Item(i).Specific.String = GlobalObject.RecordSet(0).Item("Batch") + Right(mBatchNum, 3)
                                            Next
                                        End If
                                    End If
                                    ' A form that was not in add mode and has switched to update
                                    ' mode because of the new values is saved right away by
                                    ' clicking button 1.
                                    If mMode <> "Add" Then
                                        If mForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                            mForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                        End If
                                    End If
                                Catch ex As Exception
                                    SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    ' On failure, the form keeps its mode so unsaved edits stay visible.
                                Finally
                                    mForm.Freeze(False)
                                End Try
                            End If

                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED  '---ITEM_PRESSED事件
                    If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess = True Then '--點擊確認按鈕
                        ' Only a successful add closes the form. Successful updates leave it open.
                        If mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            mForm.Close()
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE '---FORM_CLOSE事件
                    '清除彈離非模組screen在Form_ModuleHas紀錄內的FormID
                    If pVal.BeforeAction = True Then
                        If Module_FormModuleHas.ContainsKey(pVal.FormUID) Then
                            Form_ModuleHas.Remove(Module_FormModuleHas.Item(pVal.FormUID).ToString)
                            Module_FormModuleHas.Remove(pVal.FormUID)
                        End If
                    End If

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST '---ChooseFromList 事件
            End Select
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim odbds_Mat1 As SAPbouiCOM.DBDataSource

        ' The add-row menu adds a matrix row through the same helper that the LOST_FOCUS handler
        ' uses.
        If pVal.MenuUID = "1292" Then '--添加行
            oForm = SboApplication.Forms.ActiveForm
            Call PublicFun.Menu_Add_MatrixRow("@SJ_OPBA1", "Mat1", oForm, "Batch", "")
        End If

    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        Dim mForm As SAPbouiCOM.Form

        '建立表單
        Dim xmldoc As New Xml.XmlDocument
        If pVal.BeforeAction = True Then
            ' The form layout comes from an embedded resource in this assembly, named by
            ' docFormXml.
            mForm = PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")
            ' A non-superuser whose right on SJ_OPBA is not "F" gets an OK-mode form that allows
            ' only viewing and finding. For that user Set_FormData is never called, so no default
            ' values are filled in.
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then    '检查是不是超级用户,不是进一步检查权限
                If PublicFun.Get_FormRight("SJ_OPBA", SboApplication.Company.UserName, Connection) = "F" Then  '完全控制----------------------------------------
                    mForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(mForm)
                Else
                    mForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    mForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    mForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Call Set_FormData(mForm)
                Call Set_FormData(mForm)
            End If
            mForm.Visible = True

        End If


    End Sub

    ''' <summary>
    ''' Uses the document number on the form as the layout key when a report is printed.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim mForm As SAPbouiCOM.Form
        mForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = mForm.Items.Item("DocNum").Specific.string
    End Sub

    ''' <summary>
    ''' Puts the form in add mode, fills U_Date with the database's current date and U_User with the
    ''' logged-in user, and resets the line matrix. Callers must not be inside a freeze of their
    ''' own, because this method freezes and unfreezes the form itself.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim errText As String = ""
        Dim sNowDate As String
        Dim userName As String
        oMatrix = oForm.Items.Item("Mat1").Specific

        sNowDate = PublicFun.Get_NowDate(Connection)
        userName = SboApplication.Company.UserName

        oForm.Freeze(True)
        ' Links the form to report type A101, which is used for printing through LayoutKeyInfo.
        oForm.ReportType = "A101"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        Call PublicFun.Set_ItemValue_DBS("U_Date", oForm, sNowDate, "@SJ_OPBA", "WL_XL")

        Call PublicFun.Set_ItemValue_DBS("U_User", oForm, userName, "@SJ_OPBA", "WL_XL")
        Call PublicFun.Menu_Add_MatrixRest("@SJ_OPBA1", "Mat1", oForm)


        oMatrix.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim mForm As SAPbouiCOM.Form
        Dim oMat1, oMat2 As SAPbouiCOM.Matrix
        Dim odbds_Mat1 As SAPbouiCOM.DBDataSource
        Dim strSQL As String

        ' Runs after every data operation (add, update, load). Once an add has gone through, the
        ' form is still in add mode, so the defaults are filled in again for the next document.
        If BusinessObjectInfo.BeforeAction = False Then
            mForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            oMat1 = mForm.Items.Item("Mat1").Specific
            odbds_Mat1 = mForm.DataSources.DBDataSources.Item("@SJ_OPBA")

            Try
                mForm.Freeze(True)


                ' Clicks WL_XL so that item gets focus before the form is refilled.
                mForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                If mForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    Call Set_FormData(mForm)
                Else
                    ' A loaded, unchanged record turns on menus 1282 and 1281 for this form.
                    If mForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        mForm.EnableMenu("1282", True)
                        mForm.EnableMenu("1281", True)
                    End If
                End If

            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Finally
                ' Unfreezing happens in Finally, so an exception while refilling cannot leave the
                ' form frozen.
                mForm.Freeze(False)

            End Try

        End If

    End Sub

End Class
End Namespace
