' Drives a SAP Business One form bound to the user table @SJ_PLOI, handling item events, menu
' events, form data events and print layout requests passed to it through the BaseForm overrides
' and public handlers. MenuEvent_FormCreate builds the form from an embedded XML resource, and
' Set_FormData puts it in Add mode with default dates and user. A rights check then limits the
' modes for non-super users. Clicks, choose-from-list picks and the ScanLoca button read SQL
' Server through Get_DataRow on the shared Connection and write into the form's items or its
' @SJ_PLOI data source. The Create button sets the record's U_ISDY to 'N', and FormDataEvent then
' disables the editable items of any loaded record whose ISDY field shows N.
Imports System.Reflection
Imports PublicClass.PublicFun
Imports PublicClass.FromRsql
Imports System.Data.SqlClient
Namespace MMS
''' <summary>
''' Form handler whose members reach the UI through SboApplication and the database through
''' Connection; beyond Getbach it keeps no state of its own, so one instance can serve every open
''' copy of the form.
''' </summary>
Public Class SJ_PLOI
    Inherits BaseForm
    Public Getbach() As Object
    ''' <summary>
    ''' Looks up the form by FormUID on each call. Only before-action clicks and after-action
    ''' choose-from-list events do any work; other event types fall through the Select Case
    ''' untouched.
    ''' </summary>
    Public Overrides Sub ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim omatrix As SAPbouiCOM.Matrix
        Dim sSql As String = ""
        Dim oDBSource As SAPbouiCOM.DBDataSource
        oForm = SboApplication.Forms.Item(FormUID)
        ' If the form UID is registered in Form_ModuleHas, the event is cancelled and the mapped
        ' form is brought to the front. The method does not return here, so the Select Case below
        ' still runs for this event.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                Else
                    If pVal.BeforeAction = True Then
                        ' Button "1" in Add or Update mode only freezes and unfreezes the form and
                        ' lets the event bubble, so the standard add or update goes ahead
                        ' unchanged.
                        If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                            oForm.Freeze(True)
                            oForm.Freeze(False)
                        Else
                            If pVal.ItemUID = "Create" Then
                                ' Create needs OK mode so that DocEntry refers to a saved record;
                                ' in any other mode a status message is shown and the click still
                                ' bubbles.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                                    SboApplication.SetStatusBarMessage("请在确认模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Exit Sub
                                End If
                                ' Doubled single quotes keep the DocEntry text inside the SQL
                                ' literal. Setting U_ISDY to 'N' is what FormDataEvent checks to
                                ' lock the record's items the next time it is loaded in OK or
                                ' Update mode.
                                sSql = "update [@SJ_PLOI] set  U_ISDY='N'
 where DocEntry='" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"

                                ' Get_DataRow is used here only to run the update; its returned
                                ' rows are not read before the message box is shown.
                                Dim dr As System.Data.DataRow() = Get_DataRow(sSql, Connection, "")
                                SboApplication.MessageBox("发送打印编号:【" & oForm.Items.Item("DocEntry").Specific.string & "】成功，等待打印！", 1, "Ok", "", "")
                            ElseIf pVal.ItemUID = "ScanLoca" Then

                                oDBSource = oForm.DataSources.DBDataSources.Item("@SJ_PLOI")
                                ' ScanLoca works only in Add mode, because it writes into row 0 of
                                ' the unsaved @SJ_PLOI data source; in any other mode the click is
                                ' cancelled.
                                If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                                    SboApplication.SetStatusBarMessage("请在添加模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If


                                Dim CardCode As String = "S0001"
                                Dim ICODE As String = "01.07.301506"
                                Dim Batch As String = "2022531yy1"


                                '过账赛选
                                Dim Indexvalue As Integer = 1
                                Dim ExistFlag = False
                                Dim Index As Integer = 1
                                ' Each pass looks for box lines with the fixed CardCode, ICODE and
                                ' Batch values. On a match it appends the current Index to Batch,
                                ' so suffixes build up: an existing batch B becomes B1, and if B1
                                ' also exists it becomes B12. The loop stops at the first batch
                                ' text with no match, or after 1000 tries.
                                Do While (Index <= 1000)
                                    sSql = " SELECT  t0.[U_CardCode],t0.U_ItemCode, t2.U_Batch, t2.U_BoxNo FROM [LANNEZO_GZ].[dbo].[SJ_REBA2] AS t2
                                     LEFT JOIN [LANNEZO_GZ].[dbo].[@SJ_REBA1] AS t1 ON t2.DocEntry=t1.DocEntry  AND t2.LineId=t1.LineId
                                     LEFT JOIN  [LANNEZO_GZ].[dbo].[@SJ_REBA] AS t0 ON t1.DocEntry = t0.DocEntry
                                     WHERE t0.[U_CardCode]='" & CardCode & "' and t0.U_ItemCode='" & ICODE & "' and t2.U_Batch='" & Batch & "'"
                                    Dim dr As System.Data.DataRow() = Get_DataRow(sSql, Connection, "")
                                    If dr.Length = 0 Then
                                        Exit Do
                                    Else
                                        Batch = Batch & Index
                                    End If
                                    Index = Index + 1
                                Loop
                                Dim iSuffix = 1
                                ' Probes Batch followed by iSuffix without changing Batch. On a
                                ' match the counter rises by two, so the suffixes tried are 1, 3,
                                ' 5 and so on up to 999, after which iSuffix is 1001 and the loop
                                ' ends.
                                Do While (iSuffix <= 1000)
                                    sSql = " SELECT  t0.[U_CardCode],t0.U_ItemCode, t2.U_Batch, t2.U_BoxNo FROM [LANNEZO_GZ].[dbo].[SJ_REBA2] AS t2
                                     LEFT JOIN [LANNEZO_GZ].[dbo].[@SJ_REBA1] AS t1 ON t2.DocEntry=t1.DocEntry  AND t2.LineId=t1.LineId
                                     LEFT JOIN  [LANNEZO_GZ].[dbo].[@SJ_REBA] AS t0 ON t1.DocEntry = t0.DocEntry
                                     WHERE t0.[U_CardCode]='" & CardCode & "' and t0.U_ItemCode='" & ICODE & "' and t2.U_Batch='" & Batch & iSuffix & "'"
                                    Dim dr As System.Data.DataRow() = Get_DataRow(sSql, Connection, "")
                                    If dr.Length = 0 Then
                                        Exit Do
                                    Else
                                        iSuffix = iSuffix + 1
                                        iSuffix = iSuffix + 1
                                    End If


                                Loop
                                '过账赛选


                                sSql = " SELECT  t0.[U_CardCode],t0.U_ItemCode, t2.U_Batch, t2.U_BoxNo FROM [LANNEZO_GZ].[dbo].[SJ_REBA2] AS t2
                                     LEFT JOIN [LANNEZO_GZ].[dbo].[@SJ_REBA1] AS t1 ON t2.DocEntry=t1.DocEntry  AND t2.LineId=t1.LineId
                                     LEFT JOIN  [LANNEZO_GZ].[dbo].[@SJ_REBA] AS t0 ON t1.DocEntry = t0.DocEntry
                                     WHERE " & "T0.DocEntry = '" & Replace(Trim(oForm.Items.Item("Barcode").Specific.String), "'", "''") & "'" & "" & ""

                                ' The Barcode text, with its quotes doubled, is matched against
                                ' the DocEntry of @SJ_REBA. Rows start from SJ_REBA2 and reach the
                                ' header through LEFT JOINs, so a header with several box lines
                                ' returns several rows.
                                Dim drNO As System.Data.DataRow() = Get_DataRow(sSql, Connection, "")
                                ' Only the first returned row is used. The Try/Finally unfreezes
                                ' the form even if a column is missing. Any exception is
                                ' reported, and values set before the failing column stay set.
                                If drNO.Length > 0 Then
                                    Try
                                        oForm.Freeze(True)
                                        ' Values go into row 0 of the @SJ_PLOI data source so the
                                        ' bound items show them; U_Batch takes the batch of the
                                        ' first returned box line.
                                        oDBSource.SetValue("U_CardCode", 0, drNO(0).Item("U_CardCode"))
                                        oDBSource.SetValue("U_ItemCode", 0, drNO(0).Item("U_ItemCode"))
                                        oDBSource.SetValue("U_Batch", 0, drNO(0).Item("U_Batch"))

                                    Catch ex As Exception
                                        SboApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Finally
                                        oForm.Freeze(False)
                                    End Try
                                Else
                                    ' When no header matches, the data source is left untouched
                                    ' and the click is cancelled.
                                    SboApplication.SetStatusBarMessage("没有获取到数据，请检查", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                End If

                            Else

                            End If
                        End If
                    End If

                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' Picks are handled only in the after-action phase, once the chosen row is
                ' available to Get_CHOOSE_FROM_LIST_Value.
                If pVal.BeforeAction = False Then
                    If pVal.BeforeAction = False Then
                        If pVal.ItemUID = "CardCode" Then
                            Try
                                ' Reads column 0 of the chosen row. Any failure is swallowed, so
                                ' the lookups below run with whatever text CardCode already holds.
                                oForm.Items.Item("CardCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "CardCode", 0)
                                BubbleEvent = False
                            Catch ex As Exception
                            End Try

                            ' CardName is first filled from Get_CardName and then replaced from
                            ' OCRD if the query finds the code; with no OCRD row the Get_CardName
                            ' value stays.
                            oForm.Items.Item("CardName").Specific.string = Get_CardName(oForm.Items.Item("CardCode").Specific.string, Connection)

                            Dim sql As String
                            ' The OCRN join also returns CurrCode, but only CardName is copied to
                            ' the form.
                            sql = "select CurrCode,CardName from OCRD t0 left join OCRN t1 on t0.Currency=t1.CurrCode  where CardCode= '" & Replace(oForm.Items.Item("CardCode").Specific.string, "'", "''") & "' "

                            Dim dr As DataRow() = Get_DataRow(sql, Connection, "")
                            If dr.Length > 0 Then
                                oForm.Items.Item("CardName").Specific.string = dr(0).Item("CardName")

                            End If

                            BubbleEvent = False
                        ElseIf pVal.ItemUID = "ItemCode" Then
                            Try
                                oForm.Items.Item("ItemCode").Specific.string = Get_CHOOSE_FROM_LIST_Value(oForm, pVal, "ItemCode", 0)

                                BubbleEvent = False
                            Catch ex As Exception
                            End Try

                            ' ItemName is first set by passing the item code to Get_CardName, then
                            ' overwritten from OITM if the item exists.
                            oForm.Items.Item("ItemName").Specific.string = Get_CardName(oForm.Items.Item("ItemCode").Specific.string, Connection)
                            Dim sql As String

                            sql = "select ItemName,U_ItemGG from OITM t0 where ItemCode= '" & Replace(oForm.Items.Item("ItemCode").Specific.string, "'", "''") & "' "

                            Dim dr As DataRow() = Get_DataRow(sql, Connection, "")
                            If dr.Length > 0 Then
                                oForm.Items.Item("ItemName").Specific.string = dr(0).Item("ItemName")
                                ' ItemGG is set only when OITM returns a row; otherwise it keeps
                                ' its previous text.
                                oForm.Items.Item("ItemGG").Specific.string = dr(0).Item("U_ItemGG")
                            End If

                            BubbleEvent = False
                        End If

                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Dispatches standard Business One menu IDs. 1282 (Add) is handled only after the action; 1281
    ''' (Find) and the four record-navigation IDs reach their helpers in both phases, which do their
    ''' own phase filtering. Any exception goes to the status bar instead of propagating.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form
        oform = SboApplication.Forms.ActiveForm
        Try
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                Call Menu_Add(pVal)
            ElseIf pVal.MenuUID = "1281" Then
                Call Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then
                Call Menu_Navigate(pVal)
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' After Add is chosen, the Add menu is disabled, Find is enabled, and the user and three date
    ''' items get defaults. Unlike Set_FormData, this takes the user from sSysUserName and passes
    ''' the dates to Set_ItemValue as 0.
    ''' </summary>
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oform As SAPbouiCOM.Form
            oform = SboApplication.Forms.ActiveForm()
            oform.Freeze(True)
            oform.EnableMenu("1282", False)
            oform.EnableMenu("1281", True)
            Call Set_ItemValue("User", oform, sSysUserName, "WL_XL")
            Call Set_ItemValue("Date", oform, 0, "WL_XL")
            Call Set_ItemValue("SCDate", oform, 0, "WL_XL")
            Call Set_ItemValue("SHDate", oform, 0, "WL_XL")
            oform.Freeze(False)
        End If
    End Sub
    ''' <summary>
    ''' Entering Find mode re-enables Add and disables Find, the reverse of Menu_Add.
    ''' </summary>
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oform As SAPbouiCOM.Form
            oform = SboApplication.Forms.ActiveForm()
            oform.EnableMenu("1282", True)
            oform.EnableMenu("1281", False)
        End If
    End Sub
    ''' <summary>
    ''' Both menus are enabled in the before-action phase as well as after, because these calls sit
    ''' outside the BeforeAction test.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oform = SboApplication.Forms.ActiveForm
        oform.EnableMenu("1282", True)
        oform.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then
        End If
    End Sub
    ''' <summary>
    ''' Builds the form in the before-action phase of its menu event. docFormXml names a manifest
    ''' resource of this assembly that holds the form XML, and FormCount is passed on to
    ''' FormCreate_AddFields.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, docFormXml As String, bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form
            oForm = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection, "", "")
            ' Set_FormData runs for every user and switches the form to Add mode before the rights
            ' check, so the check below can still restrict the mode.
            Call Set_FormData(oForm)
            ' Super users skip the check and keep the modes set at creation. Other users with
            ' right "F" get every mode. Any other right puts the form in OK mode and restricts it
            ' to View plus the mode flag 4.
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                If Get_FormRight("SJ_PLOI", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += 4
                End If
            Else
            End If
            ' Visibility is set last, after the mode and rights have been applied.
            oForm.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' After each data event in OK or Update mode, ISDY decides which items can be used. N disables
    ''' the header fields, the Create and Wprint buttons, button "1" and ISDY itself; any other
    ''' value enables the same set again. Add and Find modes are left as they are.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                If oForm.Items.Item("ISDY").Specific.selected.value = "N" Then
                    oForm.Items.Item("SCDate").Enabled = False
                    oForm.Items.Item("SHDate").Enabled = False
                    oForm.Items.Item("Wprint").Enabled = False
                    oForm.Items.Item("Create").Enabled = False
                    oForm.Items.Item("CardCode").Enabled = False
                    oForm.Items.Item("CardName").Enabled = False


                    oForm.Items.Item("ItemCode").Enabled = False
                    oForm.Items.Item("ItemName").Enabled = False
                    oForm.Items.Item("ItemGG").Enabled = False
                    oForm.Items.Item("Qty").Enabled = False
                    oForm.Items.Item("Batch").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("1").Enabled = False
                    oForm.Items.Item("ISDY").Enabled = False
                Else
                    oForm.Items.Item("SCDate").Enabled = True
                    oForm.Items.Item("SHDate").Enabled = True
                    oForm.Items.Item("Wprint").Enabled = True
                    oForm.Items.Item("Create").Enabled = True
                    oForm.Items.Item("CardCode").Enabled = True
                    oForm.Items.Item("CardName").Enabled = True
                    oForm.Items.Item("ItemCode").Enabled = True
                    oForm.Items.Item("ItemName").Enabled = True
                    oForm.Items.Item("ItemGG").Enabled = True
                    oForm.Items.Item("Qty").Enabled = True
                    oForm.Items.Item("Batch").Enabled = True
                    oForm.Items.Item("Remark").Enabled = True
                    oForm.Items.Item("1").Enabled = True
                    oForm.Items.Item("ISDY").Enabled = True
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Called from MenuEvent_FormCreate before the rights check. Takes the date from Get_NowDate
    ''' over Connection and writes it into U_Date, U_SHDate and U_SCDate, with the company user name
    ''' in U_User. The ReportType links the form to a print report type whose key LayoutKeyInfo
    ''' supplies.
    ''' </summary>
    Private Sub Set_FormData(oForm As SAPbouiCOM.Form)
        Dim sDate As String = Get_NowDate(Connection)
        Dim sUser As String = SboApplication.Company.UserName
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        oForm.EnableMenu("1282", False)
        oForm.ReportType = "A105"
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE
        Call Set_ItemValue_DBS("U_Date", oForm, sDate, "@SJ_PLOI", "WL_XL")
        Call Set_ItemValue_DBS("U_SHDate", oForm, sDate, "@SJ_PLOI", "WL_XL")
        Call Set_ItemValue_DBS("U_SCDate", oForm, sDate, "@SJ_PLOI", "WL_XL")
        Call Set_ItemValue_DBS("U_User", oForm, sUser, "@SJ_PLOI", "WL_XL")

    End Sub
    ''' <summary>
    ''' Returns the DocEntry text of the active form as the layout key, so printing runs against the
    ''' record that form is showing.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub


End Class
End Namespace
