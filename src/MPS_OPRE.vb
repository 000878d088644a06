' Drives a document form whose lines sit in Matrix1, bound to @SJ_MMSOPRE1. MenuEvent_FormCreate
' builds the form and applies user rights. Set_FormData resets the lines to one blank row; it runs
' again after the Add menu and after each successful add through button 1. ItemEvent passes
' clicks, choose-from-list picks and button presses to their handlers. The LQCTemp link opens the
' referenced record in a second form built by FormCreate_NC, which makes each form ID unique with
' the shared FormCount counter.
Imports PublicClass

Namespace MMS
Public Class MPS_OPRE
    Inherits BaseForm


#Region "右键菜单"
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' The active form must contain Matrix1, because it is read before any menu is checked and
        ' no Try surrounds this method.
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix1").Specific
        ' Branch order matters: an after-action Add Row with visible rows is taken here, so the
        ' later Add Row branch runs only when the matrix shows no rows.
        If pVal.MenuUID = "1292" And pVal.BeforeAction = False And oMatrix.VisualRowCount > 0 Then
            oForm = SboApplication.Forms.ActiveForm
            Menu_AddRow(pVal)
        ElseIf pVal.MenuUID = "1293" Then '删除行

            oForm = SboApplication.Forms.ActiveForm
        ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then '添加行
            oForm = SboApplication.Forms.ActiveForm
            If oMatrix.VisualRowCount = 0 Then
                ' With no visible rows, the line data source is reset first; the new row is then
                ' keyed on PCode.
                PublicFun.Menu_Add_MatrixRest("@SJ_MMSOPRE1", "Matrix1", oForm)
            End If
            PublicFun.Menu_Add_MatrixRow("@SJ_MMSOPRE1", "Matrix1", oForm, "PCode", "")
        ElseIf pVal.MenuUID = "1282" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then '添加 
            Set_FormData(oForm)
            oForm.EnableMenu("1282", False)
            Menu_Add(pVal)
            oForm.EnableMenu("1281", True)
        ElseIf pVal.MenuUID = "1281" And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then '查找
            oForm.EnableMenu("1282", True)
            ' Entering find mode clears the lines left from the previous record.
            PublicFun.Menu_Add_MatrixRest("@SJ_MMSOPRE1", "Matrix1", oForm)
            oForm.EnableMenu("1281", False)
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction Then
            ' For menus 1288–1291, AutoManaged is turned on before the action. Once the form lands
            ' in OK mode, it is turned off again and Add and Find are re-enabled, all while the
            ' form is frozen.
            oForm.AutoManaged = True
        ElseIf (pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1290" Or pVal.MenuUID = "1291") And pVal.BeforeAction = False And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
            oForm.Freeze(True)
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", True)
            oForm.AutoManaged = False
            oForm.Freeze(False)
        End If
    End Sub
#End Region

#Region "项目信息维护"

    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sql As String = ""
        oForm = SboApplication.Forms.Item(FormUID)
        oMatrix = oForm.Items.Item("Matrix1").Specific

        ''#Region"事件"
        Select Case pVal.EventType

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                et_ITEM_PRESSED(FormUID, pVal)
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

        End Select

        Dim oRows As DataRow()


    End Sub

    '---------------------------菜单-------------------------------

    'MenuEvent_添加
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then

            ' Works on the active form, not one passed in.
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm

            oForm.Freeze(True)

            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)

            PublicFun.Menu_Add_MatrixRest("@SJ_MMSOPRE1", "Matrix1", oForm)


            oForm.Freeze(False)
        End If
    End Sub

    'MenuEvent_添加行
    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then

            Dim oForm As SAPbouiCOM.Form
            Dim oMatrix As SAPbouiCOM.Matrix

            oForm = SboApplication.Forms.ActiveForm
            oMatrix = oForm.Items.Item("Matrix1").Specific

            ' PName is handed to the shared row helper as the key column; nothing is added while
            ' the matrix shows no rows.
            If oMatrix.VisualRowCount > 0 Then
                PublicFun.Menu_Add_MatrixRow("@SJ_MMSOPRE1", "Matrix1", oForm, "PName", "")
            End If


        End If
    End Sub


    '-------------------事件-------------------处理----------------------
    'choose_From_List事件
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        ' Fields are written only after the pick is made; index 0 takes the first selected row.
        If Not pVal.BeforeAction Then

            If (pVal.ItemUID = "CardCode") Then
                ' Each write has its own empty Try, so a failure on the code field still lets the
                ' name field be filled.
                Try
                    oForm.Items.Item("CardCode").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("CardName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                Catch ex As Exception
                End Try
            ElseIf pVal.ItemUID = "QCTemp" Then
                Try
                    oForm.Items.Item("QCTemp").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "DocEntry", 0)
                Catch ex As Exception
                End Try
            ElseIf pVal.ItemUID = "WCRes" Then
                Try
                    oForm.Items.Item("WCRes").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("WCResName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                Catch ex As Exception
                End Try
            ElseIf pVal.ItemUID = "Shift" Then
                Try
                    oForm.Items.Item("Shift").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Code", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("TeamName").Specific.String = PublicFun.Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "Name", 0)
                Catch ex As Exception
                End Try
            End If

            ' A pick on a loaded record moves the form from OK to update mode, so button 1 will
            ' save it.
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End If
        End If
    End Sub

    'Item_Click事件
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim sql As String = ""
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        oForm = SboApplication.Forms.Item(FormUID)
        oMatrix = oForm.Items.Item("Matrix1").Specific

        oForm = SboApplication.Forms.Item(FormUID)

        If pVal.BeforeAction Then
            Try
                Select Case pVal.ItemUID
                    Case "1"
                        If pVal.BeforeAction = False Then
                        ElseIf pVal.BeforeAction Then
                            ' In add or update mode, the lines go to PublicFun.Menu_Del_MatErrRow
                            ' with U_PName as the key column before the save proceeds. Exceptions
                            ' in this branch are swallowed.
                            If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                                oForm.Freeze(True)
                                PublicFun.Menu_Del_MatErrRow("Matrix1", "@SJ_MMSOPRE1", oForm, "U_PName", "", "", "")
                                oForm.Freeze(False)
                            End If
                        End If
                    Case "COPY"

                    Case Else

                End Select
            Catch ex As Exception
            End Try
        ElseIf pVal.BeforeAction = False Then
            ' F1 and F2 switch the form between pane levels 1 and 2.
            If pVal.ItemUID = "F1" Then
                oForm.PaneLevel = 1
            ElseIf pVal.ItemUID = "F2" Then
                oForm.PaneLevel = 2
            ElseIf pVal.ItemUID = "LQCTemp" Then
                Dim sQCTemp As String = Trim(oForm.Items.Item("QCTemp").Specific.string)
                ' Doubling single quotes keeps the typed QCTemp value inside the SQL string
                ' literal.
                sql = " select DocEntry from [@SJ_MMSMMTS] where DocEntry = '" & sQCTemp.Replace("'", "''") & "'"
                RecordSet = PublicFun.RecordSet(sql, Connection, "")
                ' Only an existing @SJ_MMSMMTS record opens the 检验记录_模版 layout; an unknown value
                ' does nothing.
                If RecordSet.Length > 0 Then
                    oForm = FormCreate_NC(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.检验记录_模版.xml"), RecordSet(0)(0), FormCount, MMS_INIT.sTitleKeyName, "DocEntry")
                    oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oForm.Visible = True
                End If
            End If
        End If

    End Sub


    'MenuEvent_FormCreate
    Private Function FormCreate_NC(ByVal SBO_Application As SAPbouiCOM.Application, FileStream As System.IO.Stream, ByVal sDoc As String, ByRef FormCount As Integer, Optional sTitleKeyName As String = "", Optional sItemUID As String = "DocEntry") As SAPbouiCOM.Form
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim FormUID As String
        Dim fXml As String
        ' Disposing the reader also closes the resource stream before the XML is parsed.
        Using fl As New System.IO.StreamReader(FileStream)
            fXml = fl.ReadToEnd()
        End Using

        oXMLDoc.LoadXml(fXml)
        ' The layout must have a form uid at this path. The counter is appended to it: uid X with
        ' FormCount 3 becomes X_3, and the caller's counter, passed ByRef, moves to 4.
        FormUID = oXMLDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        oXMLDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = FormUID
        FormCount += 1
        SBO_Application.LoadBatchActions(oXMLDoc.InnerXml)


        Dim oNewForm As SAPbouiCOM.Form = SBO_Application.Forms.Item(FormUID)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = FormUID Then
            End If
        End If
        ' Find mode, sDoc written into the key item, and a click on button 1 together load that
        ' record. The key item is enabled only long enough to take the value, then locked again.
        oNewForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

        oNewForm.Items.Item(sItemUID).Enabled = True


        oNewForm.Items.Item(sItemUID).Specific.string = sDoc
        oNewForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oNewForm.Items.Item(sItemUID).Enabled = False
        Return oNewForm

    End Function

    'ItemEvent_点击
    Private Sub et_ITEM_PRESSED(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)

        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            ' After a successful add the form is still in add mode, so the lines are reset for the
            ' next record. After a successful update that leaves OK mode, only the Add menu is
            ' switched off.
            If pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                oForm.Freeze(True)
                Set_FormData(oForm)
                oForm.Freeze(False)
            ElseIf pVal.ItemUID = "1" And pVal.ActionSuccess = True And oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then

                oForm.EnableMenu("1282", False)
            End If
        End If
    End Sub
#End Region

    Overloads Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)

        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)
            ' Superusers, and users whose MPS_OPRE right is "F", get a reset, editable form;
            ' everyone else gets OK mode with view-only supported modes.
            If PublicClass.PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("MPS_OPRE", SboApplication.Company.UserName, Connection) = "F" Then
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
            oForm.Visible = True
        End If

    End Sub

    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)

        Dim oMatrix As SAPbouiCOM.Matrix
        oForm.Freeze(True)
        oMatrix = oForm.Items.Item("Matrix1").Specific
        ' The data source is reset before the matrix is cleared and given one blank row, so a new
        ' record starts with a single empty line on pane 1.
        PublicFun.Menu_Add_MatrixRest("@SJ_MMSOPRE1", "Matrix1", oForm)
        Call oMatrix.AutoResizeColumns()
        With oMatrix
            .Clear()
            .AddRow(1)
        End With
        oForm.PaneLevel = 1
        oForm.Freeze(False)
    End Sub

    '删除矩阵末尾的指定行
    Private Sub Menu_Del_MatRow(ByVal DBSName As String, ByVal sMatrixID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Object = "", Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        ' Trims trailing line records whose sKeyCode value equals sKeyValue, keeping at least one,
        ' then ensures a blank line sits at the end.
        Dim oDBS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(DBSName)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixID).Specific
        ' Flushing first makes the data source hold what the user typed before it is inspected.
        oMatrix.FlushToDataSource()
        If oDBS.Size > 1 Then
            ' The test is at the bottom, and the loop stops at size 1, so record 0 is never
            ' removed. Example: size 4 with the last two keys equal to sKeyValue removes records 3
            ' and 2, then stops because record 1 differs.
            Do
                If oDBS.GetValue(sKeyCode, oDBS.Size - 1) = sKeyValue Then
                    oDBS.RemoveRecord(oDBS.Size - 1)
                End If
            Loop Until oDBS.Size = 1 Or oDBS.GetValue(sKeyCode, oDBS.Size - 1) <> sKeyValue
        End If
        oMatrix.LoadFromDataSource()
        ' An empty matrix gets one row. Otherwise, if the last record has a non-empty key, a blank
        ' record is appended at index Size.
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        ElseIf oDBS.GetValue(sKeyCode, oDBS.Size - 1) <> "" Then
            oDBS.InsertRecord(oDBS.Size)
        End If
        oMatrix.LoadFromDataSource()
        ' Any form not in add mode is marked as changed, so the edit can be saved.
        If Not oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End If
    End Sub
End Class
End Namespace
