' Maintains a header record with a detail matrix whose rows are keyed by the ChePrj column, bound
' to the @SJ_CHESPEB1 data source. Menu events from the base form are routed by menu UID to small
' handlers that toggle the 1282 and 1281 menus and reset the form through Set_FormData.
' Set_FormData leaves one blank matrix row, and leaving the ChePrj cell calls Menu_Add_MatrixRow
' to extend the matrix. Before button "1" acts, Item_Click trims a trailing record whose U_ChePrj
' is empty, so that blank row is not sent with the document.
Imports SAPbouiCOM
Imports PublicClass

Namespace MMS
Public Class CHE_SPEB
    Inherits BaseForm

#Region "Define"
    ''' <summary>
    ''' The matrix item and its key column; Item_LOST_FOCUS reacts only to this pair, and the same
    ''' pair is passed to Menu_Add_MatrixRow from both the focus handler and the add-row menu.
    ''' </summary>
    Private sMat As String = "Matrix"
    ''' <summary>
    ''' Data source field behind sMatCol; Item_Click checks it on the last record to decide whether
    ''' that row is blank.
    ''' </summary>
    Private sDBCol As String = "U_ChePrj"
    Private sMatCol As String = "ChePrj"
    ''' <summary>
    ''' Detail data source name, used both to fetch the DBDataSource in Item_Click and as the table
    ''' argument to Menu_Add_MatrixRow.
    ''' </summary>
    Private sTableName As String = "@SJ_CHESPEB1"
    ''' <summary>
    ''' Comma-separated list of "itemUID-message" pairs checked before saving, e.g. "Qty-Enter qty"
    ''' checks item Qty and shows "Enter qty" if it is blank.
    ''' </summary>
    Private sIsNullFields As String = ""     '过滤输入为空的列
    Private sTable As String = "@SJ_CHESPEB"
#End Region

#Region "ItemEvent"
    ''' <summary>
    ''' Only click, choose-from-list and lost-focus events are dispatched; every other event type
    ''' passes through untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Item_Click(FormUID, pVal, BubbleEvent)
            Case BoEventTypes.et_CHOOSE_FROM_LIST
                Item_CHOOSE_FROM_LIST(FormUID, pVal, BubbleEvent)
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Item_LOST_FOCUS(FormUID, pVal, BubbleEvent)
        End Select
    End Sub

    ''' <summary>
    ''' After focus leaves a ChePrj cell, the matrix is frozen around Menu_Add_MatrixRow so the row
    ''' change is drawn once rather than step by step.
    ''' </summary>
    Private Sub Item_LOST_FOCUS(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = sMat Then
                If pVal.ColUID = sMatCol Then
                    oForm.Freeze(True)
                    Menu_Add_MatrixRow(sTableName, sMat, oForm, sMatCol, "")
                    oForm.Freeze(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs before button "1" is handled, so setting BubbleEvent to False here stops the action.
    ''' </summary>
    Private Sub Item_Click(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = True Then
            Select Case pVal.ItemUID
                Case "1"
                    ' Add and update mode only; in other modes the button goes ahead without
                    ' validation or trimming.
                    If oForm.Mode = BoFormMode.fm_ADD_MODE Or oForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                        If sIsNullFields <> "" Then
                            Dim sFieldsArr() As String = sIsNullFields.Split(",")
                            For i As Integer = 0 To sFieldsArr.Length - 1
                                Dim sValsArr() As String = sFieldsArr(i).Split("-")
                                ' The first blank item found shows its message and cancels the
                                ' action, so later entries in the list are not checked.
                                If oForm.Items.Item(sValsArr(0)).Specific.string = "" Then
                                    Set_StatusBarMessage(SboApplication, SBOLanguage, sValsArr(1), "", BoMessageTime.bmt_Short, False)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            Next
                        End If

                        Dim oDBDS As SAPbouiCOM.DBDataSource
                        Dim oSboMatrix As SAPbouiCOM.Matrix

                        oDBDS = oForm.DataSources.DBDataSources.Item(sTableName)

                        oSboMatrix = oForm.Items.Item(sMat).Specific
                        ' Flushing first copies cell edits into oDBDS; without it the blank-row
                        ' test would read stale values.
                        oSboMatrix.FlushToDataSource()
                        ' Only the last record is tested, so a blank row in the middle is kept;
                        ' with Size 0 nothing is removed.
                        If oDBDS.Size > 0 Then
                            If oDBDS.GetValue(sDBCol, oDBDS.Size - 1) = "" Then
                                oDBDS.RemoveRecord(oDBDS.Size - 1)
                            End If
                        End If
                        ' Reloads the matrix so it shows the trimmed data source that the button
                        ' then uses.
                        oSboMatrix.LoadFromDataSource()
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' After a choice is made, copies fields of the first selected row (index 0) into the header
    ''' items; for ItemCode that is code, name and U_DWGCode, for CardCode it is code and name.
    ''' </summary>
    Private Sub Item_CHOOSE_FROM_LIST(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        If pVal.BeforeAction = False Then
            If pVal.ItemUID = "ItemCode" Then
                ' Each copy has its own empty Catch, so a failure on one field does not stop the
                ' others from being filled.
                Try
                    oForm.Items.Item("ItemCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("ItemName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemName", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("DWGCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "U_DWGCode", 0)
                Catch ex As Exception
                End Try
            ElseIf pVal.ItemUID = "CardCode" Then
                Try
                    oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                Catch ex As Exception
                End Try
                Try
                    oForm.Items.Item("CardName").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardName", 0)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
#End Region

#Region "MenuEvent"
    ''' <summary>
    ''' Builds the form before the menu action from the XML resource named by docFormXml, then sets
    ''' it up by user rights.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, _
                                    ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oXMLDoc As New System.Xml.XmlDocument

        If pVal.BeforeAction = True Then
            oForm = PublicFun.FormCreate(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, MMS_INIT.sTitleKeyName)

            '--------------------设置初始化窗体值
            If PublicFun.Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("CHE_SPEB", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = BoAutoFormMode.afm_All
                    Set_FormData(oForm)

                Else
                    ' Any other right value leaves the form in OK mode with only view and find
                    ' allowed, so no record can be added.
                    oForm.Mode = BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = BoAutoFormMode.afm_View
                    oForm.SupportedModes = oForm.SupportedModes + BoAutoFormMode.afm_Find
                End If
            Else
                Set_FormData(oForm)
            End If
            ' Fills the ItemType combo from item group codes and names in OITB on every open,
            ' whatever the user's rights.
            Dim Query As String = "select ItmsGrpCod,ItmsGrpNam  from OITB "
            PublicFun.Set_ComboxValue(Query, oForm, "ItemType", Connection, "")
            oForm.Visible = True
        End If
        oForm = Nothing
    End Sub

    ''' <summary>
    ''' Resets the form to add mode with an empty matrix plus one blank row; that row is what
    ''' Item_Click later drops if ChePrj is still empty.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        oForm.Mode = BoFormMode.fm_ADD_MODE
        Dim oGMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Matrix").Specific
        oGMatrix.AutoResizeColumns()
        With oGMatrix
            .Clear()
            .AddRow(1)
        End With

        ' Clicking WL_XL moves focus there once the matrix is reset.
        oForm.Items.Item("WL_XL").Click(BoCellClickType.ct_Regular)
    End Sub

    Public Sub RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
    End Sub

    ''' <summary>
    ''' Routes by menu UID; the four UIDs 1288 to 1291 all go to Menu_Navigate, and UIDs not listed
    ''' are ignored.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.MenuUID = "1282" Then
            Menu_Add(pVal)
        ElseIf pVal.MenuUID = "1281" Then
            Menu_Find(pVal)
        ElseIf pVal.MenuUID = "1292" Then
            Menu_AddRow(pVal)
        ElseIf pVal.MenuUID = "1293" Then
            Menu_DelRow(pVal, BubbleEvent)
        ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
            Menu_Navigate(pVal)
        End If
    End Sub

    ''' <summary>
    ''' Has no BeforeAction test, so it runs both before and after the action and re-enables 1282
    ''' and 1281 each time.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)
    End Sub

    ''' <summary>
    ''' After the menu has switched the form, 1282 is enabled and 1281 disabled.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub

    ''' <summary>
    ''' The reverse of Menu_Find: 1282 is disabled, 1281 enabled, and the form is reset through
    ''' Set_FormData.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)

            Set_FormData(oForm)
        End If
    End Sub

    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow(sTableName, sMat, oForm, sMatCol, "")
        End If
    End Sub

    ''' <summary>
    ''' Only the before-action pass does anything: it asks for confirmation, and a "No" sets
    ''' BubbleEvent to False so the row stays.
    ''' </summary>
    Private Sub Menu_DelRow(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        If pVal.BeforeAction = False Then

        ElseIf pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            If PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要删除该行?", "Do you want to delete this record?", "是", "否", "Yes", "No") = True Then
                BubbleEvent = True
            Else
                BubbleEvent = False
                Exit Sub
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
