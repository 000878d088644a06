' Drives a document form with a business partner in the header and a matrix "Mat" bound to the
' "@SJ_LOKD1" data source, plus a U_Status flag on "@SJ_LOKD" that a close menu sets to 'C'. Item
' events resize a frame, fill header and line fields from choose-from-list picks, switch panes and
' keep a blank entry row at the bottom of the matrix. Menu events are routed to helpers for add,
' find, row insert and row delete. Each row edit follows the same order: flush the matrix to the
' data source, change the records there, then reload the matrix. MenuEvent_FormCreate builds the
' form from an embedded XML resource, then either initialises it through Set_FormData or limits it
' to view and find modes, depending on the user's rights.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml

Namespace MMS
''' <summary>
''' Form handler driven through the BaseForm overrides. It uses SboApplication, Connection,
''' RecordSet, FormCount, SBOLanguage and sSysUserName as shared state across all events.
''' </summary>
Public Class HJU_LOKD
    Inherits BaseForm

    ''' <summary>
    ''' oForm is looked up once from pVal.FormUID and reused by the branches below. Every branch
    ''' acts only on the after-action pass, and BubbleEvent is never changed in this method.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        '--------------------------------------------------------------------------------------
        'Function   :   ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        'Descrption :   物料类型单事件处理函数集
        'Parameter  :   FormUID-表单唯一标示符 
        '               pVal-表单事件信息结构体
        '               BubbleEvent-事件传递标示
        'Return     :  
        '--------------------------------------------------------------------------------------

        Dim oForm As Form = SboApplication.Forms.Item(pVal.FormUID)
        Select Case pVal.EventType  '事件类型
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE             '缩放窗体事件
                oForm = SboApplication.Forms.Item(FormUID)
                If pVal.BeforeAction = False And oForm.Visible = True Then
                    ' Stretches the "RECT" frame so its right edge sits 5 pixels past the matrix.
                    ' For example, RECT.Left 10, Mat.Left 20 and Mat.Width 500 give a width of
                    ' 515, so the frame ends at 525 while the matrix ends at 520.
                    oForm.Items.Item("RECT").Width = oForm.Items.Item("Mat").Left - oForm.Items.Item("RECT").Left + oForm.Items.Item("Mat").Width + 5
                    ' Same rule vertically with a 10 pixel margin: RECT.Top 50, Mat.Top 60 and
                    ' Mat.Height 200 give a height of 220, so the frame ends at 270, 10 below the
                    ' matrix bottom at 260.
                    oForm.Items.Item("RECT").Height = oForm.Items.Item("Mat").Top - oForm.Items.Item("RECT").Top + oForm.Items.Item("Mat").Height + 10
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST        '选择列表自定义事件
                Dim oMatrix As Matrix
                Dim oDBSource As DBDataSource
                If pVal.ItemUID = "LoptCode" Then
                    If pVal.BeforeAction = False Then
                        Try
                            ' Each field is filled in its own Try, so a failing lookup leaves that
                            ' field unchanged without stopping the next assignment. Both code and
                            ' name are read from row 0 of the selection.
                            oForm.Items.Item("LoptCode").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                        Catch ex As Exception

                        End Try
                        Try
                            oForm.Items.Item("LoptName").Specific.string = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf pVal.ItemUID = "Mat" Then
                    If pVal.BeforeAction = False Then
                        oMatrix = oForm.Items.Item("Mat").Specific
                        oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_LOKD1")

                        ' A pick in the LomkCode column copies the chosen record's Code and its
                        ' province, city and country fields into the same matrix row. Each copy is
                        ' guarded separately, as in the header branch.
                        If pVal.ColUID = "LomkCode" Then
                            Try
                                oMatrix.Columns.Item("LomkCode").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                            Catch ex As Exception

                            End Try
                            '自动添加选择省份
                            Try
                                oMatrix.Columns.Item("State").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsProv", 0)
                            Catch ex As Exception

                            End Try
                            '自动添加选择城市
                            Try
                                oMatrix.Columns.Item("City").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsCity", 0)
                            Catch ex As Exception

                            End Try
                            '自动添加选择国家
                            Try
                                oMatrix.Columns.Item("Country").Cells.Item(pVal.Row).Specific.String = PublicClass.PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_LodsCont", 0)
                            Catch ex As Exception

                            End Try
                            Try
                                ' If the last visible row now holds a code, a blank row is
                                ' appended, so there is always an empty line for the next entry.
                                If Trim(oMatrix.Columns.Item("LomkCode").Cells.Item(oMatrix.VisualRowCount).Specific.String) <> "" Then
                                    oMatrix.AddRow(1, -1)
                                End If
                            Catch ex As Exception

                            End Try
                            ' Flushing first makes the loop below work on the data source records,
                            ' which are then compacted, renumbered and reloaded.
                            oMatrix.FlushToDataSource()

                            Dim i As Integer = 0
                            ' Removes every record with an empty U_LomkCode except the last one,
                            ' and numbers the survivors by position. i only advances when a record
                            ' is kept, because RemoveRecord shifts the next record into index i.
                            ' Example: codes A, blank, B, blank become A, B, blank with VisOrder
                            ' 1, 2, 3.
                            If oDBSource.Size > 1 Then
                                Do While i < oDBSource.Size
                                    If i <> oDBSource.Size - 1 Then
                                        If Trim(oDBSource.GetValue("U_LomkCode", i)) = "" Then
                                            oDBSource.RemoveRecord(i)
                                        Else
                                            oDBSource.SetValue("VisOrder", i, i + 1)
                                            ' LineId is blanked on every kept record, so none
                                            ' keeps the line number it had before the removals.
                                            oDBSource.SetValue("LineId", i, "")
                                            i = i + 1
                                        End If
                                    Else
                                        oDBSource.SetValue("VisOrder", i, i + 1)
                                        oDBSource.SetValue("LineId", i, "")
                                        i = i + 1
                                    End If
                                Loop
                            ElseIf oDBSource.Size = 1 Then
                                oDBSource.SetValue("VisOrder", 0, 1)
                                oDBSource.SetValue("LineId", 0, "")
                            End If
                            oMatrix.LoadFromDataSource()
                        End If

                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_CLICK                   '鼠标点击事件
                ' F1 and F2 switch the form between pane levels 1 and 2, which controls which
                ' items are shown.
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
                        Dim oMat As Matrix
                        oMat = oForm.Items.Item("Mat").Specific
                        Try
                            ' Selects only the clicked row and clears any other selection;
                            ' Menu_AddRow reads this selection. Any error from SelectRow is
                            ' ignored.
                            oMat.SelectRow(pVal.Row, True, False)
                        Catch ex As Exception

                        End Try

                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_VALIDATE                '数值改变事件
                If pVal.BeforeAction = False Then
                    If pVal.ItemUID = "Mat" Then
                        Dim oMat As Matrix
                        oMat = oForm.Items.Item("Mat").Specific
                        ' When a LomkCode cell changes on the last visible row, a blank row is
                        ' appended, matching the choose-from-list branch.
                        If pVal.ColUID = "LomkCode" And pVal.ItemChanged = True Then
                            If pVal.Row = oMat.VisualRowCount Then
                                oMat.AddRow(1, -1)
                            End If
                        End If
                    End If
                End If

        End Select
    End Sub

    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        '--------------------------------------------------------------------------------------
        'Function   :   MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        'Descrption :   出租房单事件处理函数集
        'Parameter  :   pVal-表单事件信息结构体 
        '               BubbleEvent-True,Transfer event to SAP;False, SAP stop
        'Return     :  
        '--------------------------------------------------------------------------------------

        Dim oForm As Form
        ' Menu events carry no form ID, so the active form is used; the helpers below look it up
        ' the same way.
        oForm = SboApplication.Forms.ActiveForm
        ' Menu IDs 1282, 1281, 1292 and 1293 go to helpers that receive both the before and after
        ' passes; only 1286 is handled inline.
        If pVal.MenuUID = "1282" Then          '新增
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then      '查询
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then      '添加行
            Menu_AddRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1293" Then      '删除行
            Menu_DelRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1286" Then      '关闭
            Dim sSql As String = ""
            ' For a 1286 event that is not an inner event, the standard menu action is cancelled
            ' on either pass. Its only effect then is the status update below.
            If pVal.InnerEvent = False Then
                BubbleEvent = False
            End If
            If pVal.BeforeAction Then
                ' The form must be in OK mode, meaning no pending edits, before the status is
                ' changed.
                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' The DocEntry text is trimmed and its single quotes are doubled before it
                    ' goes into the SQL literal. Any returned row means the document already has
                    ' status 'C'.
                    sSql = "SELECT TOP 1 DocEntry FROM [@SJ_LOKD] WHERE DocEntry = '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.string), "'", "''") & "' AND U_Status = 'C'"
                    RecordSet = PublicClass.PublicFun.Get_DataRow(sSql, Connection, "")
                    If RecordSet.Length > 0 Then
                        SboApplication.SetStatusBarMessage("当单据已经关闭，不允许重复操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    Else
                        ' Chinese and English prompt texts are both passed to the helper. Its
                        ' result decides whether to continue, and answering No cancels the menu
                        ' action.
                        If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要关闭当前合同单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                            Try
                                oForm.Freeze(True)
                                Dim sDocNum As String = Trim(oForm.Items.Item("DocNum").Specific.string)
                                Dim sDocEntry As String = Trim(oForm.Items.Item("DocEntry").Specific.string)
                                ' Writes U_Status = 'C' straight into the header table for the
                                ' form's DocEntry, with the same quote doubling as the check
                                ' above.
                                sSql = "UPDATE [@SJ_LOKD]  SET U_Status = 'C' WHERE DocEntry = '" & Replace(sDocEntry, "'", "''") & "' "
                                PublicClass.PublicFun.RecordSet(sSql, Connection, "")
                                SboApplication.SetStatusBarMessage("合同关闭成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Catch ex As Exception
                                SboApplication.SetStatusBarMessage("关闭失败，稍后请核对单据状态!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            Finally
                                oForm.Freeze(False)
                                ' Whether the update succeeded or failed, the form is unfrozen and
                                ' menu item 1304 is activated.
                                SboApplication.ActivateMenuItem("1304")
                            End Try
                        Else
                            BubbleEvent = False
                        End If
                    End If
                End If
            Else

            End If
        End If

    End Sub
    ''' <summary>
    ''' After find mode is entered, Add is enabled and Find disabled. Menu_Add does the reverse, so
    ''' after either switch exactly one of the two menus is available.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        '--------------------------------------------------------------------------------------
        'Function   :    Menu_Find(ByRef pval as MenuEvent)
        'Descrption :    查询模式菜单按钮设置
        'Parameter  :    pVal-表单事件信息结构体
        'Return     :  
        '--------------------------------------------------------------------------------------

        If pVal.BeforeAction = False Then
            Dim oForm As Form
            oForm = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)      '新增
            oForm.EnableMenu("1281", False)     '查询
        End If
    End Sub

    ''' <summary>
    ''' Mirror of Menu_Find for add mode; the freeze groups both menu changes into one redraw.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        '--------------------------------------------------------------------------------------
        'Function   :    Menu_Add(ByRef pval as MenuEvent)
        'Descrption :    新增模式菜单按钮设置
        'Parameter  :    pVal-表单事件信息结构体
        'Return     :  
        '--------------------------------------------------------------------------------------

        If pVal.BeforeAction = False Then
            Dim oForm As Form
            oForm = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            oForm.Freeze(False)
        End If
    End Sub

    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        '--------------------------------------------------------------------------------------
        'Function   :   Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        'Descrption :   添加行事件函数集
        'Parameter  :   pVal-表单事件信息结构体
        '               BubbleEvent-事件传递标示
        'Return     :  
        '--------------------------------------------------------------------------------------
        Dim oForm As Form
        oForm = SboApplication.Forms.ActiveForm
        ' Work happens only on the after pass. The matrix is flushed first so the insert works on
        ' current cell values.
        If pVal.BeforeAction = False Then
            Dim oMatrix As Matrix
            Dim oDBSource As DBDataSource
            Dim Row As Integer
            oMatrix = oForm.Items.Item("Mat").Specific
            oMatrix.FlushToDataSource()
            ' GetNextSelectedRow gives the 1-based row of the first selected matrix row, or -1
            ' when nothing is selected; in that case a message is shown instead.
            Row = oMatrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
            If Row > 0 Then
                Try
                    oForm.Freeze(True)
                    oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_LOKD1")
                    Try
                        oForm.Freeze(True)
                        ' InsertRecord takes a 0-based index, so inserting at Row places the new
                        ' record just after the selected one. Selecting row 2 inserts at index 2,
                        ' which shows as matrix row 3.
                        oDBSource.InsertRecord(Row)
                        ' The new record gets explicit empty text fields and zero range, price and
                        ' minimum values.
                        oDBSource.SetValue("U_LomkCode", Row, "")
                        oDBSource.SetValue("U_State", Row, "")
                        oDBSource.SetValue("U_City", Row, "")
                        oDBSource.SetValue("U_Country", Row, "")
                        oDBSource.SetValue("U_SecType", Row, "")
                        oDBSource.SetValue("U_RangeFrom", Row, 0)
                        oDBSource.SetValue("U_RangeTo", Row, 0)
                        oDBSource.SetValue("U_Price", Row, 0)
                        oDBSource.SetValue("U_MinVote", Row, 0)

                    Catch ex As Exception

                    Finally
                        ' The reload sits in Finally, so the matrix reflects the data source even
                        ' if a SetValue failed.
                        oMatrix.LoadFromDataSource()
                        Try
                            ' Row + 1 is the inserted row in 1-based matrix numbering; clicking
                            ' its LomkCode cell puts the cursor there.
                            oMatrix.Columns.Item("LomkCode").Cells.Item(Row + 1).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)
                        Catch ex As Exception

                        End Try
                        ' Inserting into a saved document is a change, so OK mode becomes update
                        ' mode to allow saving.
                        If oForm.Mode = BoFormMode.fm_OK_MODE Then
                            oForm.Mode = BoFormMode.fm_UPDATE_MODE
                        End If
                        oForm.Freeze(False)

                    End Try
                Catch ex As Exception

                Finally
                    oForm.Freeze(False)

                End Try
            Else
                SboApplication.SetStatusBarMessage("请先选中一行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                BubbleEvent = False
            End If
        Else

        End If
    End Sub

    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        '--------------------------------------------------------------------------------------
        'Function   :   MatrixMenu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        'Descrption :   删除行事件函数集
        'Parameter  :   pVal-表单事件信息结构体
        '               BubbleEvent-事件传递标示
        'Return     :  
        '--------------------------------------------------------------------------------------

        Dim oForm As Form
        oForm = SboApplication.Forms.ActiveForm
        Dim oMat As Matrix
        oMat = oForm.Items.Item("Mat").Specific
        ' On the before pass the user must confirm; answering No cancels the deletion. On the
        ' after pass the rows are tidied by Menu_Del_MatRow.
        If pVal.BeforeAction = True Then
            If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
            Else
                BubbleEvent = False
            End If
        Else
            Try
                oForm.Freeze(True)
                ' U_LomkCode is the key column, and the default empty key value means trailing
                ' rows without a code are the ones trimmed.
                Menu_Del_MatRow("@SJ_LOKD1", "Mat", oForm, "U_LomkCode")
            Catch ex As Exception

            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        '--------------------------------------------------------------------------------------
        'Function   :    MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        'Parameter  :    pVal-表单事件信息结构体 
        '                BubbleEvent-事件传递标示 
        '                docFormXml-窗体UI信息XML
        '                bModule-是否加载个性化模块菜单
        'Return     :  
        '--------------------------------------------------------------------------------------

        Dim oForm As Form                                      '窗口  
        Dim XmlDoc As New XmlDocument                                                       '定义创建窗体需要用到的XML文档   

        ' Form creation runs on the before-action pass; the after-action pass does nothing.
        If pVal.BeforeAction = False Then                                                     '创建菜单按下前      

        ElseIf pVal.BeforeAction = True Then                                                  '创建菜单按下后            
            ' The XML layout is read from a resource embedded in this assembly and named by
            ' docFormXml.
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, "")    '创建窗体
            ' Superusers always get Set_FormData. Other users need right "F" for HJU_LOKD;
            ' otherwise the form opens in OK mode, limited to view and find, without defaults
            ' being filled.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("HJU_LOKD", SboApplication.Company.UserName, Connection) = "F" Then      '拥有创建权限
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)                                                            '自动填充表单数据
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    ' SupportedModes is a flag set, so adding afm_Find to afm_View allows both
                    ' modes.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
                Call Set_FormData(oForm)                                                            '自动填充表单数据
            End If

            ' The form is shown only after its mode and initial data are set.
            oForm.Visible = True                                                                '窗体可见

        End If
    End Sub

    ''' <summary>
    ''' Clears the matrix and leaves one blank row, fills DocUser and DocDate through Set_ItemValue,
    ''' loads the TrnspCode combo from OSHP rows with U_Type 'B', and opens pane 1. Any error is
    ''' ignored, and the form is always unfrozen in Finally.
    ''' </summary>
    Private Sub Set_FormData(oForm As Form)
        '-------------------------------------------------------------------------------------
        'Function: Set_FormData(oForm As Form)
        'Discription : 窗体初始化函数
        'Parameter : oForm 窗体
        'Return :
        '-------------------------------------------------------------------------------------
        Dim oMat As Matrix
        Dim sSql As String = ""

        Try
            oForm.Freeze(True)
            oMat = oForm.Items.Item("Mat").Specific
            oMat.Clear()
            oMat.AddRow(1, -1)              '添加一行空行
            '设置表单默认值
            PublicClass.PublicFun.Set_ItemValue("DocUser", oForm, sSysUserName, "WL_XL")
            PublicClass.PublicFun.Set_ItemValue("DocDate", oForm, 0, "WL_XL")
            '设置承运人
            sSql = "SELECT TrnspCode,TrnspName FROM OSHP WHERE U_Type = 'B'"
            PublicClass.PublicFun.Set_ComboxValue(sSql, oForm, "TrnspCode", Connection, "")

            ' Clicking F1 and setting PaneLevel 1 together start the form on the first tab.
            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            oForm.PaneLevel = 1 '打开第一页

        Catch ex As Exception

        Finally
            oForm.Freeze(False)

        End Try
    End Sub

    ''' <summary>
    ''' Trims trailing records whose sKeyCode value equals sKeyValue, which defaults to an empty
    ''' string. It then makes sure the matrix ends with a blank entry row and marks the form for
    ''' update.
    ''' </summary>
    Private Sub Menu_Del_MatRow(DBSName As String, sMatrixID As String, oForm As Form, sKeyCode As String, Optional sKeyValue As Object = "", Optional sKeyCode2 As Object = "", Optional sKeyValue2 As Object = "")
        '-------------------------------------------------------------------------------------
        'Function: Menu_Del_MatRow(DBSName As String, sMatrixID As String, oForm As Form, sKeyCode As String, Optional sKeyValue As Object = "", Optional sKeyCode2 As Object = "", Optional sKeyValue2 As Object = "")
        'Discription : 删除矩阵行
        'Parameter : DBSName 表名，sMatrixId 矩阵id，oForm 窗体，sKeyCode 删除行依靠的字段，sKeyValue 删除行主键字段的字段值  
        'Return :
        '-------------------------------------------------------------------------------------
        Dim oDBSource As DBDataSource, oMatrix As Matrix, i As Integer

        oDBSource = oForm.DataSources.DBDataSources.Item(DBSName)
        oMatrix = oForm.Items.Item(sMatrixID).Specific
        oMatrix.FlushToDataSource()

        If oDBSource.Size > 1 Then '表格内大于等于一行
            ' The loop body runs at least once; if the last key already differs, the first pass
            ' removes nothing and the condition ends the loop. Only trailing matches go, so keys
            ' A, blank, B, blank, blank become A, blank, B. The loop also stops at one record.
            Do
                If Trim(oDBSource.GetValue(sKeyCode, oDBSource.Size - 1)) = sKeyValue _
                    Then oDBSource.RemoveRecord(oDBSource.Size - 1)
            Loop Until (oDBSource.Size = 1) Or (Trim(oDBSource.GetValue(sKeyCode, oDBSource.Size - 1)) <> sKeyValue)
        End If

        oMatrix.LoadFromDataSource()
        ' An empty matrix gets one row, which is flushed back so the data source also holds a
        ' record.
        If oMatrix.RowCount = 0 Then '矩阵为空
            oMatrix.AddRow(1, -1)
            oMatrix.FlushToDataSource()
        Else
            ' If the last record has a key, an empty record is appended at the end, so A, blank, B
            ' becomes A, blank, B, blank after the reload.
            If Trim(oDBSource.GetValue(sKeyCode, oDBSource.Size - 1)) <> "" Then
                oDBSource.InsertRecord(oDBSource.Size)
            End If
        End If
        oMatrix.LoadFromDataSource()
        ' Any mode other than add becomes update mode, so the deletion can be saved.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If
    End Sub

End Class
End Namespace
