' Drives an SAP Business One production plan form whose header is bound to @SJ_MMS200H and whose
' lines are bound to @SJ_MMS200L and shown in matrix Mat1. ItemEvent checks each line and keeps
' the sales order lines it came from in step through the U_SJ_Lot column of RDR1. Adding a plan
' takes two steps: the click on button "1" before the action builds a batch of UPDATE statements
' in sUpdateStr, and the ITEM_PRESSED event after a successful add runs that batch. The "Cancel"
' button reverses those quantities, and the "BOM" button approves the plan. Child forms are tied
' to their parent through module-wide dictionaries. Menu events switch the add and find menus and
' set default values through Set_FormData and Set_ItemStatus.
Imports PublicClass.PublicFun
Imports System.Reflection
Imports System.IO
Imports System.Xml

Namespace MMS
''' <summary>
''' Overrides the ItemEvent and MenuEvent handlers of BaseForm and adds the FormDataEvent handler.
''' </summary>
Public Class MRP_PRDP : Inherits BaseForm

    Dim sTable As String = "@ZW30L"
    Dim sCol As String = "U_ItemCode"
    ''' <summary>
    ''' Holds the sales order UPDATE batch. The ADD-mode click on "1" builds it before the action,
    ''' and the ITEM_PRESSED handler runs it after the add succeeds, so the two events must arrive
    ''' in that order for the same form.
    ''' </summary>
    Dim sUpdateStr As String

    ''' <summary>
    ''' Handles business object events. After a record loads it sets which items can be edited.
    ''' Before a new record is added it stamps the creating user and the date.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
        Dim oDBDS As SAPbouiCOM.DBDataSource
        Dim oDBDS_Sub As SAPbouiCOM.DBDataSource

        ' Runs only after the load, because Set_ItemStatus reads the Verifier field of the record
        ' just loaded.
        If BusinessObjectInfo.BeforeAction = False And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            Try
                Set_ItemStatus(oform)
            Catch ex As Exception
                SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End Try
        ElseIf BusinessObjectInfo.BeforeAction = True And BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD Then
            oform.Freeze(True)
            ' Writes the user into "User" just before the add so the saved header holds the user
            ' who added it. Set_FormData instead uses sSysUserName.
            Set_ItemValue("User", oform, SboApplication.Company.UserName, "WL_XL")
            Set_ItemValue("Date", oform, 0, "WL_XL")
            oform.Freeze(False)
        End If
    End Sub

    ''' <summary>
    ''' Loads a form definition from an XML stream and gives it a unique ID so the same resource can
    ''' be opened several times. For example, a form uid "F" with FormCount 3 opens as "F_3", and
    ''' FormCount becomes 4.
    ''' </summary>
    Public Overloads Function FormCreate(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "") As SAPbouiCOM.Form
        Dim sXML As String
        '创建窗体
        Dim oXmlDoc As New XmlDocument
        Dim sFormUniqueID As String
        Dim oStreamReader As StreamReader
        ' Reads the whole stream into a string first so the uid can be changed in the XML DOM
        ' before SAP sees it.
        oStreamReader = New StreamReader(FileStream)
        sXML = oStreamReader.ReadToEnd
        oStreamReader.Close()
        oXmlDoc.LoadXml(sXML)
        sFormUniqueID = oXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText & "_" & FormCount
        ' Writes the new uid back into the XML so that LoadBatchActions creates the form under
        ' that ID and Forms.Item can find it.
        oXmlDoc.SelectSingleNode("Application/forms/action/form/@uid").InnerText = sFormUniqueID
        FormCount += 1

        If sTitleKeyName <> "" Then
            sXML = oXmlDoc.InnerXml
            ' Replaces the placeholder text "关键字标题" everywhere in the XML with the caller's title
            ' key name, only when one is given.
            sXML = sXML.Replace("关键字标题", sTitleKeyName)
            SBO_Application.LoadBatchActions(sXML)
        Else
            SBO_Application.LoadBatchActions(oXmlDoc.InnerXml)
        End If

        FormCreate = SBO_Application.Forms.Item(sFormUniqueID)
        If Not SBO_Application.Forms.ActiveForm Is Nothing Then
            If SBO_Application.Forms.ActiveForm.UniqueID = sFormUniqueID Then
            End If
        End If
    End Function

    ''' <summary>
    ''' Central item event handler. Each branch is chosen by event type, item UID, before/after
    ''' phase and form mode. Setting BubbleEvent to False in a before-action branch stops SAP's
    ''' default handling, such as the save.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form = SboApplication.Forms.Item(FormUID)
        Dim oDBDS As SAPbouiCOM.DBDataSource
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sSQL_Update As String

        ' When this form already has an open child recorded in Form_ModuleHas, that child is
        ' brought to the front and SAP's own handling of the event is stopped. The Select Case
        ' below still runs.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas(pVal.FormUID).ToString).Select()
        End If

        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                ' The DataLoad button opens the plan selection form, but only in add mode.
                If pVal.ItemUID = "DataLoad" And pVal.BeforeAction = False Then
                    If oform.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                        Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        Exit Sub
                    End If
                    oform = FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.主生产计划_选择.xml"), FormCount, MMS_INIT.sTitleKeyName)
                    ' Records the link in both directions, parent to child and child to parent, so
                    ' either form can find the other.
                    Form_ModuleHas.Add(pVal.FormUID, oform.UniqueID)
                    Module_FormModuleHas.Add(oform.UniqueID, pVal.FormUID)
                ElseIf pVal.ItemUID = "Cancel" And pVal.BeforeAction = False Then
                    Dim sSQL As String
                    sSQL = ""
                    '检查模式
                    If Not oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下执行此操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    oform.Freeze(True)
                    oDBDS = oform.DataSources.DBDataSources.Item("@SJ_MMS200L")
                    oMatrix = oform.Items.Item("Mat1").Specific
                    ' Copies matrix edits into the data source so GetValue and SetValue below work
                    ' on what is on screen.
                    oMatrix.FlushToDataSource()
                    For i As Integer = 0 To oDBDS.Size - 1
                        If Trim(oDBDS.GetValue("U_SJ_Lot", i)) <> "Y" And Trim(oDBDS.GetValue("U_Status", i)) = "A" Then
                            ' Finds the sales order line by DocEntry, looked up from the order
                            ' number in U_ORNO, and by LineNum from U_ORLN. For example, a line
                            ' with U_Qty 5 adds "update rdr1 set U_SJ_Lot = U_SJ_Lot - 5 ...".
                            ' Statements are joined so that one RecordSet call runs the whole
                            ' batch.
                            sSQL = sSQL & " update rdr1 set U_SJ_Lot = U_SJ_Lot - " & CDbl(oDBDS.GetValue("U_Qty", i)) & " " & vbLf & " where DocEntry = '" & Sql_Str(Get_DocEntryByDocNum("ORDR", Trim(oDBDS.GetValue("U_ORNO", i)), Connection)) & "' " & " and LineNum = '" & Sql_Str(Trim(oDBDS.GetValue("U_ORLN", i))) & "' "
                            oDBDS.SetValue("U_Status", i, "B")
                        End If
                    Next
                    ' Lines already marked "B" add no SQL, so a second Cancel on the same plan
                    ' reaches this message and changes nothing.
                    If sSQL = "" Then
                        oform.Freeze(False)
                        SboApplication.MessageBox("无可取消的生产计划!", 1, "Ok", "", "")
                        Exit Sub
                    End If
                    ' The new "B" statuses are shown and the sales order SQL runs first. The form
                    ' is then put into update mode and "1" is clicked, which saves the statuses.
                    oMatrix.LoadFromDataSource()
                    PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                    oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    oform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    oform.Items.Item("Mat1").Enabled = False
                    oform.Freeze(False)
                ElseIf pVal.ItemUID = "BOM" And Trim(oform.Items.Item("Verifier").Specific.String) = "" And pVal.BeforeAction = False Then
                    If Not oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    Try
                        oform.Freeze(True)
                        oDBDS = oform.DataSources.DBDataSources.Item("@SJ_MMS200H")
                        oMatrix = oform.Items.Item("Mat1").Specific
                        oDBDS = oform.DataSources.DBDataSources.Item("@SJ_MMS200L")
                        oMatrix.FlushToDataSource()
                        sUpdateStr = ""
                        ' The data source uses 0-based offsets (i), while matrix cells are
                        ' 1-based, so the same line is read from the matrix with Cells.Item(i +
                        ' 1).
                        For i As Integer = 0 To oDBDS.Size - 1
                            ' Only lines with U_PORB "P" get the BOM checks. Every line must pass
                            ' the planned finish date check further down.
                            If Trim(oDBDS.GetValue("U_PORB", i)) = "P" Then
                                If Trim(oDBDS.GetValue("U_Version", i)) = "" Then
                                    SboApplication.SetStatusBarMessage("第" & i + 1 & "行 BOM版本号不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                Dim sItemCode As String = oMatrix.Columns.Item("ItemCode").Cells.Item(i + 1).Specific.string
                                Dim sBOMVer As String = oMatrix.Columns.Item("BOMVer").Cells.Item(i + 1).Specific.string
                                ' Calls SJ_MMSBOMSet with 'F' and an empty key. If it returns
                                ' rows, the product has options to configure, so U_BOMS must show
                                ' one of the two finished configuration states.
                                Dim sSQL As String = "exec SJ_MMSBOMSet '" & Sql_Str(sItemCode) & "','" & Sql_Str(sBOMVer) & "','F',''"
                                Dim oDR() As DataRow
                                oDR = Get_DataRow(sSQL, Connection, "")
                                If oDR.Length > 0 Then
                                    If Trim(oDBDS.GetValue("U_BOMS", i)) <> "已选配完整" And Trim(oDBDS.GetValue("U_BOMS", i)) <> "无选配清单" Then
                                        SboApplication.SetStatusBarMessage("第" & i + 1 & "行 未选配!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                        BubbleEvent = False
                                        Exit Sub
                                    End If
                                End If
                                ' Gets the validity window of the BOM version. A null start date
                                ' becomes 1999.01.01 and a null end date becomes 2999.01.01, so a
                                ' version with neither date set is always in force.
                                sSQL = " select docnum, isnull(u_sdate,'1999.01.01') u_sdate , isnull(u_edate,'2999.01.01') u_edate from [@sj_mmsbomc] where u_prdcode = '" & Sql_Str(Trim(oDBDS.GetValue("U_ItemCode", i))) & "' and U_BomCode = '" & Sql_Str(Trim(oDBDS.GetValue("U_Version", i))) & "' "
                                oDR = Get_DataRow(sSQL, Connection, "")
                                If oDR.Length = 0 Then
                                    SboApplication.SetStatusBarMessage("第" & i + 1 & "行 输入的BOM版本号与产品代码不匹配,或该产品未制定物料清单!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                                ' Column 1 is the start date and column 2 is the end date. The
                                ' current time must lie between them, or the line is rejected as
                                ' expired.
                                If Now < oDR(0).Item(1) Or Now > oDR(0).Item(2) Then
                                    SboApplication.SetStatusBarMessage("第" & i + 1 & "行 输入的BOM版本号已失效!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    BubbleEvent = False
                                    Exit Sub
                                End If
                            End If
                            If Trim(oDBDS.GetValue("U_PFDate", i)) = "" Then
                                SboApplication.SetStatusBarMessage("第" & i + 1 & "行 计划完工日期不能为空!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                        Next
                        ' Reached only when every line passed. All lines are then set to status
                        ' "A", the state that the Cancel branch later reverses.
                        For i As Integer = 0 To oDBDS.Size - 1
                            oDBDS.SetValue("U_Status", i, "A")
                        Next
                        oMatrix.LoadFromDataSource()
                        Try
                            ' Any error while setting the header Status combo to "A" is ignored,
                            ' so approval continues.
                            oform.Items.Item("Status").Specific.Select("A", SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Catch ex As Exception

                        End Try

                        ' Stamps the approval date, time and approver. A non-empty Verifier is
                        ' what Set_ItemStatus and the double-click handler use to lock the plan.
                        Set_ItemValue("VerDate", oform, 0, "WL_XL")
                        Set_ItemValue("VerTime", oform, Get_Hour_Min(), "WL_XL")
                        Set_ItemValue("Verifier", oform, Get_UserName(SboApplication.Company.UserName, Connection), "WL_XL")
                        ' Clicks WL_XL to move focus off the edited cells before the form is
                        ' switched to update mode and saved through "1".
                        oform.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                        oform.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        oform.Items.Item("Mat1").Enabled = False
                        oform.Items.Item("User").Enabled = False
                        oform.Items.Item("DueDate").Enabled = False
                        oform.Items.Item("Remark").Enabled = False
                        oform.Items.Item("Mat1").Enabled = False
                    Catch ex As Exception
                        SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Exit Sub
                    Finally
                        ' Finally unfreezes the form on every path, including the Exit Sub after a
                        ' failed check.
                        oform.Freeze(False)
                    End Try
                ElseIf pVal.ItemUID = "1" And oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE And pVal.BeforeAction = True Then
                    ' Before an update is saved, matrix rows are passed to Menu_Del_MatErrRow with
                    ' U_ORNO as the key column.
                    Menu_Del_MatErrRow("Mat1", "@SJ_MMS200L", oform, "U_ORNO", "", "", "")
                ElseIf pVal.ItemUID = "1" And oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE And pVal.BeforeAction = True Then
                    ' Before an add is saved: a plan with no rows is rejected, each row's quantity
                    ' is checked, and the RDR1 batch to run once the add succeeds is built.
                    Dim oldSql As String
                    Try
                        oform.Freeze(True)
                        oMatrix = oform.Items.Item("Mat1").Specific
                        If oMatrix.VisualRowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            Exit Sub
                        Else
                            Menu_Del_MatErrRow("Mat1", "@SJ_MMS200L", oform, "U_ORNO", "", "", "")
                        End If
                        oDBDS = oform.DataSources.DBDataSources.Item("@SJ_MMS200L")
                        oMatrix.FlushToDataSource()
                        sUpdateStr = ""
                        oldSql = ""
                        For i As Integer = 0 To oDBDS.Size - 1
                            ' Trim returns a string, so this compares it with 0 as a number. "0"
                            ' and "0.00" both count as zero and block the add.
                            If Trim(oDBDS.GetValue("U_QTY", i)) = 0 Then
                                SboApplication.SetStatusBarMessage("第" & i + 1 & "行 数量不能为0!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                BubbleEvent = False
                                Exit Sub
                            End If
                            ' Adds this line's quantity to the sales order line, treating a null
                            ' U_SJ_Lot as 0. For example, quantity 3 becomes
                            ' "U_SJ_Lot=isnull(U_SJ_Lot,0)+'3'". Lines are separated by vbLf so
                            ' the ITEM_PRESSED handler can run them all in one call.
                            sUpdateStr = sUpdateStr & "update RDR1 set U_SJ_Lot=isnull(U_SJ_Lot,0)+'" & Sql_Str(Trim(oDBDS.GetValue("U_QTY", i))) & "' where DocEntry = '" & Get_DocEntryByDocNum("ORDR", Trim(oDBDS.GetValue("U_ORNO", i)), Connection) & "' and LineNum='" & Sql_Str(Trim(oDBDS.GetValue("U_ORLN", i))) & "'" & vbLf
                        Next
                    Catch ex As Exception
                        ' Emptying the batch here means a later successful add cannot apply a
                        ' half-built set of updates.
                        sUpdateStr = ""
                        BubbleEvent = False
                        SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Finally
                        oform.Freeze(False)
                    End Try
                End If
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK    '双击行选配
                ' A double-click on the BOMS cell opens the BOM configuration form for that line.
                ' The form must be in OK mode, the plan must not be approved, and the line needs
                ' both an item code and a BOM version.
                If pVal.ItemUID = "Mat1" And pVal.BeforeAction = False And pVal.ColUID = "BOMS" Then
                    Dim oMat As SAPbouiCOM.Matrix = oform.Items.Item("Mat1").Specific
                    If oform.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        SboApplication.SetStatusBarMessage("请在确认状态下设置BOM配选方案！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If oform.Items.Item("Verifier").Specific.String <> "" Then
                        SboApplication.SetStatusBarMessage("单据已经审批通过,操作失败!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        BubbleEvent = False
                        Exit Sub
                    End If
                    If oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string <> "" Then
                        If oMat.Columns.Item("BOMVer").Cells.Item(pVal.Row).Specific.string <> "" Then
                            Dim sItemCode As String = oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string
                            Dim sItemName As String = oMat.Columns.Item("ItemName").Cells.Item(pVal.Row).Specific.string
                            Dim sBOMVer As String = oMat.Columns.Item("BOMVer").Cells.Item(pVal.Row).Specific.string
                            Dim sSQL As String = "select cast(t1.DocEntry as nvarchar(20))+'*'+cast(t1.LineNum as nvarchar(20)) from rdr1 t1 left join ordr t2 on t1.docentry = t2.docentry    where t2.docnum = '" & Sql_Str(oMat.Columns.Item("ORNO").Cells.Item(pVal.Row).Specific.string) & "' and t1.LineNum = '" & Sql_Str(oMat.Columns.Item("ORLN").Cells.Item(pVal.Row).Specific.string) & "'  "
                            GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                            If GlobalObject.RecordSet.Length = 0 Then
                                SboApplication.SetStatusBarMessage("未找到对应的销售订单行!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                Exit Sub
                            End If
                            Dim sLineNum As String = GlobalObject.RecordSet(0)(0)
                            ' Remembers which plan row was double-clicked in IsSelectRow.
                            IsSelectRow = pVal.Row
                            oform = PublicClass.PublicFun.FormCreate(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.销售订单_BOM选配.xml"), FormCount, MMS_INIT.sTitleKeyName)
                            oform.DataSources.UserDataSources.Item("ItemCode").Value = sItemCode
                            oform.DataSources.UserDataSources.Item("ItemName").Value = sItemName
                            oform.DataSources.UserDataSources.Item("Ver").Value = sBOMVer
                            ' Passes the sales order line key to the child form with an "S"
                            ' prefix, for example "S57*2".
                            oform.DataSources.UserDataSources.Item("DocEntry").Value = "S" & sLineNum

                            ' Asks SJ_MMSBOMSet for the configurable parts of this sales order
                            ' line. The key is read from the child form's DocEntry item.
                            sSQL = "exec SJ_MMSBOMSet '" & Sql_Str(sItemCode) & "','" & Sql_Str(sBOMVer) & "','F','" & Sql_Str(oform.Items.Item("DocEntry").Specific.string) & "'"
                            Dim oDR() As DataRow
                            oDR = Get_DataRow(sSQL, Connection, "")
                            If oDR.Length > 0 Then
                                oform.Freeze(True)
                                Dim oGrid As SAPbouiCOM.Grid
                                oGrid = oform.Items.Item("Grid1").Specific
                                Dim oDT As SAPbouiCOM.DataTable = oform.DataSources.DataTables.Item("DataTable")
                                ' Runs the same procedure call into the child form's first data
                                ' table and binds it to Grid1.
                                oform.DataSources.DataTables.Item(0).ExecuteQuery(sSQL)
                                oGrid.DataTable = oform.DataSources.DataTables.Item("DataTable")
                                oGrid.Columns.Item(1).LinkedObjectType = "4"
                                oform.Freeze(False)
                            Else
                                SboApplication.SetStatusBarMessage("不存在选配的物料清单!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                                ' With nothing to configure, the child form stays open but its
                                ' Update button is hidden.
                                oform.Items.Item("Update").Visible = False
                            End If
                            ' Records the child in the second pair of dictionaries, separate from
                            ' Form_ModuleHas, so the redirect at the top of this handler does not
                            ' apply to it.
                            Form_ModuleHas2.Add(pVal.FormUID, oform.UniqueID)
                            Module_FormModuleHas2.Add(oform.UniqueID, pVal.FormUID)
                        Else
                            SboApplication.SetStatusBarMessage("请输入产品的BOM版本号!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                        End If
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED   '点击BOM版本超链接查看BOM版本管理
                ' The link arrow on BOMVer opens the BOM version form for the document whose
                ' product code and version match the row. Nothing opens when no match exists.
                If pVal.ColUID = "BOMVer" And pVal.BeforeAction = False And pVal.ItemUID = "Mat1" Then
                    Dim sSQL As String
                    Dim oMat As SAPbouiCOM.Matrix = oform.Items.Item("Mat1").Specific
                    sSQL = " select docnum from [@sj_mmsbomc] where u_prdcode = '" & Sql_Str(oMat.Columns.Item("ItemCode").Cells.Item(pVal.Row).Specific.string) & "' and u_bomcode = '" & Sql_Str(oMat.Columns.Item("BOMVer").Cells.Item(pVal.Row).Specific.string) & "'  "
                    GlobalObject.RecordSet = PublicClass.PublicFun.RecordSet(sSQL, Connection, "")
                    If GlobalObject.RecordSet.Length > 0 Then
                        oform = FormCreate_Mgs(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream("MMS.BOM版本管理.xml"), GlobalObject.RecordSet(0)(0), FormCount, MMS_INIT.sTitleKeyName, "DocNum")
                        oform.Visible = True
                    End If

                End If

                ' Links in other matrix columns open the object named by that column's linked
                ' object type, with the cell value as the key.
                If pVal.ColUID <> "BOMVer" Then
                    If oform.Items.Item(pVal.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX And pVal.BeforeAction = False Then
                        oMatrix = oform.Items.Item(pVal.ItemUID).Specific
                        Try
                            SysInit.LinkForm_Create.LinkForm_Create(oMatrix.Columns.Item(pVal.ColUID).ExtendedObject.LinkedObjectType, oMatrix.Columns.Item(pVal.ColUID).Cells.Item(pVal.Row).Specific.string, FormCount, SboApplication, Connection)
                            ' LinkForm_Create takes FormCount by value, so the counter is advanced
                            ' here to keep the next form ID unique.
                            FormCount += 1
                        Catch ex As Exception
                            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Finally
                            oform.Freeze(False)
                        End Try
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                ' Runs the batch built at the before-action click on "1", only when the add
                ' succeeded. The form is still in add mode at this point, and Set_FormData then
                ' resets the defaults for the next entry.
                If pVal.ItemUID = "1" And pVal.BeforeAction = False And pVal.ActionSuccess And oform.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    PublicClass.PublicFun.RecordSet(sUpdateStr, Connection, "")
                    Set_FormData(oform)
                ElseIf pVal.ItemUID = "1" And pVal.BeforeAction = False And oform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then

                End If
        End Select
    End Sub

    'SQL字符串转义
    Private Function Sql_Str(ByVal oValue As Object) As String
        ' Doubles every single quote so a value can sit inside a quoted SQL literal. For example,
        ' O'Neil becomes O''Neil.
        Return Replace(CStr(oValue), "'", "''")
    End Function

    ''' <summary>
    ''' Sends menu commands for the active form: add, find, hiding user fields (6913, before action
    ''' only) and record navigation. Exceptions appear in the status bar.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oform As SAPbouiCOM.Form

        Try
            oform = SboApplication.Forms.ActiveForm
            If pVal.MenuUID = "1282" Then
                Menu_Add(pVal)   '添加
            ElseIf pVal.MenuUID = "1281" Then
                Menu_Find(pVal)  '查找
            ElseIf pVal.MenuUID = "6913" Then
                If pVal.BeforeAction = True Then
                    Hide_UFormItem(SboApplication, oform)
                End If
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then  '单据导航
                Menu_Navigate(pVal)
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        If pVal.BeforeAction = True Then
            Dim oForm As SAPbouiCOM.Form

            oForm = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly().GetManifestResourceStream(docFormXml), FormCount, Connection, "@SJ_MMS200L", MMS_INIT.sTitleKeyName)
            '设置窗体状态
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                ' A non-super user whose MRP_PRDP right is "F" gets every mode and the default
                ' values. Any other right opens the form in OK mode with view support plus the
                ' extra mode flag 4.
                If Get_FormRight("MRP_PRDP", SboApplication.Company.UserName, Connection) = "F" Then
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

    '设置窗体初始值
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' Freezing keeps the form from redrawing while several items change.
        oForm.Freeze(True)

        ' Defaults the creating user and the date. Set_ItemStatus then sets what can be edited
        ' from the Verifier field.
        Set_ItemValue("User", oForm, sSysUserName, "WL_XL")
        Set_ItemValue("Date", oForm, 0, "WL_XL")

        '设置窗体元素状态
        Set_ItemStatus(oForm)
        oForm.Freeze(False)
    End Sub

    '设置窗体元素状态
    Private Sub Set_ItemStatus(ByRef oForm As SAPbouiCOM.Form)

        ' Locks or unlocks editing from the Verifier field. An approved plan has its Qty column,
        ' matrix, remark and due date locked and row deletion (menu 1293) disabled. An unapproved
        ' plan has them enabled.
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_MMS200H")

        Try

            If oForm.Items.Item("Verifier").Specific.String <> "" Then
                oMatrix = oForm.Items.Item("Mat1").Specific
                oMatrix.Columns.Item("Qty").Editable = False
                Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                oForm.Items.Item("Mat1").Enabled = False
                oForm.Items.Item("Remark").Enabled = False
                oForm.Items.Item("DueDate").Enabled = False
                oForm.Items.Item("Mat1").Enabled = False
                SboApplication.Menus.Item("1293").Enabled = False   '行删除
            ElseIf oForm.Items.Item("Verifier").Specific.String = "" Then
                oMatrix = oForm.Items.Item("Mat1").Specific
                oMatrix.Columns.Item("Qty").Editable = True
                Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.string
                oForm.Items.Item("Mat1").Enabled = True
                oForm.Items.Item("Remark").Enabled = True
                oForm.Items.Item("DueDate").Enabled = True
                ' Any error while enabling the row delete menu is ignored, so the rest of the
                ' status setup still takes effect.
                Try
                    SboApplication.Menus.Item("1293").Enabled = True   '行删除
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage("窗体状态设置失败! ex - " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    '单据导航
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oform As SAPbouiCOM.Form

        oform = SboApplication.Forms.ActiveForm
        oform.EnableMenu("1282", True)    '添加
        oform.EnableMenu("1281", True)    '查找
        Exit Sub
    End Sub

    '查找
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oform As SAPbouiCOM.Form

        ' Acts after the form has entered find mode: find is disabled and add is enabled.
        If pVal.BeforeAction = False Then
            oform = SboApplication.Forms.ActiveForm
            oform.EnableMenu("1282", True)    '添加
            oform.EnableMenu("1281", False)    '查找
        End If
    End Sub

    '添加
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oform As SAPbouiCOM.Form

        ' Acts after the form has entered add mode: add is disabled, find is enabled, and the
        ' defaults for a new plan are written.
        If pVal.BeforeAction = False Then
            oform = SboApplication.Forms.ActiveForm
            oform.EnableMenu("1282", False)    '添加
            oform.EnableMenu("1281", True)    '查找
            Set_FormData(oform)
            '设置窗体元素状态
            Set_ItemStatus(oform)
        End If
    End Sub

    Private Sub Menu_AddRow(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oform As SAPbouiCOM.Form

        If pVal.BeforeAction = False Then
            oform = SboApplication.Forms.ActiveForm
            Menu_Add_MatrixRow("@SJ_MMSBOMC1", "Matrix", oform, "ItemCode", "")
        End If
    End Sub
End Class
End Namespace
