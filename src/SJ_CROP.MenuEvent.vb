' Handles menu and form-data events for the cutting document form. Its header lives in @SJ_CROP,
' and its two line tables @SJ_CROP1 and @SJ_CROP2 are bound to the matrices Mat1 and Mat2.
' MenuEvent sends menu 1282 (add) to Set_FormData, menu 1292 (add row) to the row helpers, and
' menu 1284 (cancel) through a confirmation dialog to Menu_Cancel. Copy_CurrentData captures the
' shown document's key, switches the form to add mode through menu 1282 so Set_FormData resets it,
' then refills both line data sources from the database. MenuEvent_FormCreate builds the form from
' an embedded XML resource and applies user rights, and FormDataEvent shows or hides the action
' buttons depending on whether the document status is H.
Imports System.Xml
Imports System.Data.SqlClient

Namespace MMS
Partial Public Class SJ_CROP : Inherits BaseForm
    '2019.08.05 切割单
    Private Sub Copy_CurrentData(ByVal oForm As SAPbouiCOM.Form, ByRef BubbleEvent As Boolean)
        ' Copies the line rows of the displayed document into a new add-mode record. Both line
        ' tables are reloaded from the database by the captured DocEntry and written record by
        ' record into the cleared data sources, and header values are not copied here.
        Dim oDataRow As DataRow()
        Dim Sql As String
        Dim oMat1, oMat2 As SAPbouiCOM.Matrix
        ' DocEntry is read before menu 1282 is activated, because MenuEvent answers 1282 by running
        ' Set_FormData on this form. Single quotes are doubled because the value is concatenated
        ' into a SQL string literal.
        Dim DocEntry As String = Trim(oForm.DataSources.DBDataSources.Item("@SJ_CROP").GetValue("DocEntry", 0)).Replace("'", "''")
        ' After this call the form's data sources describe the new record, so the DocEntry
        ' captured above is what links the queries back to the source document.
        SboApplication.ActivateMenuItem("1282")
        Dim oDBMaster As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP") '主表
        Dim oDBLine1 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP1") '行表
        Dim oDBLine2 As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP2") '行表
        oMat1 = oForm.Items.Item("Mat1").Specific
        oMat2 = oForm.Items.Item("Mat2").Specific
        Try
            oForm.Freeze(True)
            '第一行矩阵
            oMat1.Clear()
            ' Both the matrix and its data source are cleared, so InsertRecord(i) below builds
            ' records at indexes 0 to n-1 with no leftover rows ahead of them.
            oDBLine1.Clear()
            ' The header's DocEntry is matched against DocEntry. Rows with an empty or null
            ' LineId are not copied.
            Sql = " select t0.DocEntry,isnull(t0.U_ProtCode,'') 母件编号,isnull(t0.U_ProtName,'') 母件描述,isnull(t0.U_ItemGG,'') 规格,isnull(t0.U_Unit,'') 单位,isnull(t0.U_Quantity,0) 数量
	                    ,isnull(t0.U_WareCode,'') 材料仓编号,isnull(t0.U_WhsName,'') 材料仓名称,isnull(t0.U_TWhsCode,'') 裁切仓编号,isnull(t0.U_TWhsName,'') 裁切仓名称,t0.LineId
                    from [@SJ_CROP1] t0 
                    Where DocEntry = '" & DocEntry & "' And  Isnull(LineId,'') <> '' "
            ' Columns are read back by the Chinese aliases given in the SELECT, so renaming an
            ' alias in the SQL requires the same change in the SetValue calls.
            oDataRow = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")
            ' With no source rows in @SJ_CROP1 the copy stops with BubbleEvent False before Mat2
            ' is touched; the Finally block still unfreezes and shows the form.
            If oDataRow.Length > 0 Then
                For i As Integer = 0 To oDataRow.Length - 1
                    oDBLine1.InsertRecord(i)
                    oDBLine1.SetValue("U_ProtCode", i, oDataRow(i)("母件编号"))
                    oDBLine1.SetValue("U_ProtName", i, oDataRow(i)("母件描述"))
                    oDBLine1.SetValue("U_ItemGG", i, oDataRow(i)("规格"))
                    oDBLine1.SetValue("U_Unit", i, oDataRow(i)("单位"))
                    oDBLine1.SetValue("U_Quantity", i, oDataRow(i)("数量"))
                    oDBLine1.SetValue("U_WareCode", i, oDataRow(i)("材料仓编号"))
                    oDBLine1.SetValue("U_WhsName", i, oDataRow(i)("材料仓名称"))
                    oDBLine1.SetValue("U_TWhsCode", i, oDataRow(i)("裁切仓编号"))
                    oDBLine1.SetValue("U_TWhsName", i, oDataRow(i)("裁切仓名称"))
                Next
                ' LoadFromDataSource pushes the new data source records into the grid; without it
                ' the matrix would keep showing the cleared state.
                oMat1.LoadFromDataSource()
            Else
                BubbleEvent = False
                Exit Sub
            End If
            '第二行矩阵
            oMat2.Clear()
            oDBLine2.Clear()
            Sql = " select t0.DocEntry,isnull(t0.U_MItemCode,'') 母件编号,isnull(t0.U_MItemName,'') 母件描述,isnull(t0.U_MItemGG,'') 母件规格,isnull(t0.U_MQty,0) 母件数量,
	                    isnull(t0.U_CRItemGG,'') 裁切规格,isnull(t0.U_MatCode,'') 子件编号,isnull(t0.U_MatName,'') 子件描述,isnull(t0.U_ItemGG,'') 子件规格,isnull(t0.U_Unit,'') 单位,
	                    isnull(t0.U_JYJSQty,0) 建议卷数,isnull(t0.U_JYQty,0) 建议数量,isnull(t0.U_PQty,0) 片数,isnull(t0.U_MQty,0) 米数或重量,isnull(t0.U_Count,0) 数量,			
	                    isnull(t0.U_CQKD,0) 裁切宽度,isnull(t0.U_Area,0) 面积,isnull(t0.U_BomQty,0) 'BOM开片',isnull(t0.U_ActQty,0) 实际开片,isnull(t0.U_Bulk,0) 比容,isnull(t0.U_Rate,0) 裁切比例,
	                    isnull(t0.U_Entrepot,'') 裁切仓编号,isnull(t0.U_WhsName,'') 裁切仓名称,isnull(t0.U_TWhsCode,'') 材料仓编号,isnull(t0.U_TWhsName,'') 材料仓名称,t0.LineId
                    from [@SJ_CROP2] t0 
                    Where DocEntry = '" & DocEntry & "' And  Isnull(LineId,'') <> '' "
            ' Same pattern as the first matrix; for example, a source document with three
            ' @SJ_CROP2 rows yields records 0, 1 and 2 in the same order the query returns them.
            oDataRow = PublicClass.PublicFun.Get_DataRow(Sql, GlobalObject.Connection, "")
            If oDataRow.Length > 0 Then
                For i As Integer = 0 To oDataRow.Length - 1
                    oDBLine2.InsertRecord(i)
                    oDBLine2.SetValue("U_MItemCode", i, oDataRow(i)("母件编号"))
                    oDBLine2.SetValue("U_MItemName", i, oDataRow(i)("母件描述"))
                    oDBLine2.SetValue("U_MItemGG", i, oDataRow(i)("母件规格"))
                    oDBLine2.SetValue("U_MQty", i, oDataRow(i)("母件数量"))
                    oDBLine2.SetValue("U_CRItemGG", i, oDataRow(i)("裁切规格"))
                    oDBLine2.SetValue("U_MatCode", i, oDataRow(i)("子件编号"))
                    oDBLine2.SetValue("U_MatName", i, oDataRow(i)("子件描述"))
                    oDBLine2.SetValue("U_ItemGG", i, oDataRow(i)("子件规格"))
                    oDBLine2.SetValue("U_Unit", i, oDataRow(i)("单位"))
                    oDBLine2.SetValue("U_JYJSQty", i, oDataRow(i)("建议卷数"))
                    oDBLine2.SetValue("U_JYQty", i, oDataRow(i)("建议数量"))
                    oDBLine2.SetValue("U_PQty", i, oDataRow(i)("片数"))
                    ' U_MQty is set a second time; both aliases are read from the same source
                    ' column U_MQty, so the value written does not change.
                    oDBLine2.SetValue("U_MQty", i, oDataRow(i)("米数或重量"))
                    oDBLine2.SetValue("U_Count", i, oDataRow(i)("数量"))
                    oDBLine2.SetValue("U_CQKD", i, oDataRow(i)("裁切宽度"))
                    oDBLine2.SetValue("U_Area", i, oDataRow(i)("面积"))
                    oDBLine2.SetValue("U_BomQty", i, oDataRow(i)("BOM开片"))
                    oDBLine2.SetValue("U_ActQty", i, oDataRow(i)("实际开片"))
                    oDBLine2.SetValue("U_Bulk", i, oDataRow(i)("比容"))
                    oDBLine2.SetValue("U_Rate", i, oDataRow(i)("裁切比例"))
                    ' In @SJ_CROP2, U_Entrepot holds the cutting warehouse and U_TWhsCode the
                    ' material warehouse, whereas in @SJ_CROP1 U_TWhsCode is the cutting
                    ' warehouse; the aliases keep each value in its own column.
                    oDBLine2.SetValue("U_Entrepot", i, oDataRow(i)("裁切仓编号"))
                    oDBLine2.SetValue("U_WhsName", i, oDataRow(i)("裁切仓名称"))
                    oDBLine2.SetValue("U_TWhsCode", i, oDataRow(i)("材料仓编号"))
                    oDBLine2.SetValue("U_TWhsName", i, oDataRow(i)("材料仓名称"))
                Next
                oMat2.LoadFromDataSource()
            Else
                BubbleEvent = False
                Exit Sub
            End If
            ' Add is disabled once both matrices are filled, so it cannot be chosen again on this
            ' form and rerun Set_FormData over the copied rows.
            oForm.EnableMenu("1282", False)
        Catch ex As Exception
        Finally
            ' A Finally block also runs on the Exit Sub paths inside Try, so every exit leaves the
            ' form visible and unfrozen.
            oForm.Visible = True
            oForm.Freeze(False)
        End Try
    End Sub

    '菜单事件（重写）
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ' Dispatches by menu UID and phase. Add and add-row are handled after the system action
        ' (BeforeAction False); cancel is handled before it, so that setting BubbleEvent to False
        ' can stop it.
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        ' These lookups run outside the Try, so the active form must contain items Mat1 and Mat2
        ' when any menu event reaches this handler.
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        oForm = SboApplication.Forms.ActiveForm
        Try
            '数据加载
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then
                oForm.Freeze(True)
                ' By now the system has already switched the form to add mode; Set_FormData then
                ' rebuilds the line row sets and stamps the dates and user, which Copy_CurrentData
                ' relies on.
                Set_FormData(oForm)
                oForm.Freeze(False)
            ElseIf pVal.MenuUID = "1292" And pVal.BeforeAction = False Then
                oForm = SboApplication.Forms.ActiveForm
                ' Only a matrix with no visible rows gets its row set rebuilt by
                ' Menu_Add_MatrixRest. A row is then appended to both matrices, keyed on ProtCode
                ' for Mat1 and MatCode for Mat2.
                If oMat1.VisualRowCount = 0 Then
                    PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_CROP1", "Mat1", oForm)
                End If
                If oMat2.VisualRowCount = 0 Then
                    PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_CROP2", "Mat2", oForm)
                End If
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_CROP1", "Mat1", oForm, "ProtCode", "")
                PublicClass.PublicFun.Menu_Add_MatrixRow("@SJ_CROP2", "Mat2", oForm, "MatCode", "")
                '取消
            ElseIf pVal.MenuUID = "1284" And pVal.BeforeAction = True Then
                ' The prompt is passed in Chinese and English together with SBOLanguage. Only a
                ' True answer continues to Menu_Cancel; any other answer sets BubbleEvent False
                ' and drops the menu action.
                If PublicClass.PublicFun.Set_MsgBox(SboApplication, SBOLanguage, "确认要取消单据?", "Do you want to delete this record?", "是", "否", "Yes", "No") Then
                    Menu_Cancel(pVal, BubbleEvent)
                Else
                    BubbleEvent = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString)
        End Try
    End Sub

    '取消单据
    Private Sub Menu_Cancel(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef bubbleevent As Boolean)
        ' Cancels the document directly in the database. It acts only in the before phase and
        ' requires OK mode, a status other than H and an empty U_MSTDoc. Each failed check shows a
        ' status message, sets BubbleEvent False and returns.
        Dim Sql As String = ""
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        Dim oDBMaster As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP") '主表
        If pVal.BeforeAction Then
            If (oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, True) : bubbleevent = False : Exit Sub
            End If
            If Trim(oDBMaster.GetValue("U_DocStatus", 0)) = "H" Then
                SboApplication.SetStatusBarMessage("当前单据已经取消,操作终止!", SAPbouiCOM.BoMessageTime.bmt_Short, True) : bubbleevent = False : Exit Sub
            End If
            If Trim(oDBMaster.GetValue("U_MSTDoc", 0)) <> "" Then
                SboApplication.SetStatusBarMessage("单据创建单据，不允许取消!", SAPbouiCOM.BoMessageTime.bmt_Short, True) : bubbleevent = False : Exit Sub
            End If
            ' Both statements are sent as one batch. Batch-selection rows of type SJ_CROP for this
            ' document are deleted, then the header status becomes H. The key is read from the
            ' DocNum item, doubled for quotes, and compared with DocEntry in both tables.
            Sql = "  delete [SJ_BatchSelect] where DocType='SJ_CROP' and DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'
                      update [@SJ_CROP] set U_DocStatus ='H' where DocEntry = '" & Replace(CStr(oForm.Items.Item("DocNum").Specific.string), "'", "''") & "'"
            PublicClass.PublicFun.RecordSet(Sql, GlobalObject.Connection, "")
            ' Menu 1304 reloads the form, so it shows the H status just written.
            SboApplication.ActivateMenuItem("1304")
            SboApplication.SetStatusBarMessage("单据取消成功!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        End If
    End Sub

    '表单数据加载(创建新单/弹出界面)
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        ' Acts only in the before phase. The form layout is read from the embedded resource named
        ' by docFormXml, and GlobalObject.FormCount is passed to FormCreate.
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
        If pVal.BeforeAction Then
            oForm = PublicClass.PublicFun.FormCreate(SboApplication, System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), GlobalObject.FormCount, "") '创建窗体

            '设置初始化状态
            If PublicClass.PublicFun.Check_IsSuperUser(GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = False Then
                If PublicClass.PublicFun.Get_FormRight("SJ_CROP", GlobalObject.SboApplication.Company.UserName, GlobalObject.Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                    Call Set_FormData(oForm)
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Find + SAPbouiCOM.BoAutoFormMode.afm_View
                    ' The mode values are flags, so adding afm_Add keeps find and view and enables
                    ' add as well.
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Add
                End If
            Else
                Call Set_FormData(oForm)
            End If


            oForm.ReportType = "A019"
            oForm.PaneLevel = 1
            oForm.Visible = True
        End If
    End Sub

    '表单初始化
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        ' The date comes from the database through Get_NowDate, and one value fills the document,
        ' start and due dates. Each field is written through Set_ItemValue_DBS with @SJ_CROP and
        ' WL_XL.
        Dim sNowDate As String = PublicClass.PublicFun.Get_NowDate(GlobalObject.Connection)
        Dim User As String = SboApplication.Company.UserName
        Dim oMat1 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim oMat2 As SAPbouiCOM.Matrix = oForm.Items.Item("Mat2").Specific
        Try
            oForm.Freeze(True)
            '创建行集
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_CROP1", "Mat1", oForm)
            PublicClass.PublicFun.Menu_Add_MatrixRest("@SJ_CROP2", "Mat2", oForm)

            oForm.Items.Item("F1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            PublicClass.PublicFun.Set_ItemValue_DBS("U_TaxDate", oForm, sNowDate, "@SJ_CROP", "WL_XL")
            PublicClass.PublicFun.Set_ItemValue_DBS("U_StartDate", oForm, sNowDate, "@SJ_CROP", "WL_XL")
            PublicClass.PublicFun.Set_ItemValue_DBS("U_DueDate", oForm, sNowDate, "@SJ_CROP", "WL_XL")
            PublicClass.PublicFun.Set_ItemValue_DBS("U_User", oForm, User, "@SJ_CROP", "WL_XL")

            oForm.Visible = True
        Catch ex As Exception
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    Private Sub App_ItemStatus(ByVal bBoolean As Boolean, ByVal oForm As SAPbouiCOM.Form)
        oForm.Freeze(True)

        oForm.Freeze(False)
    End Sub

    '加载后数据事件
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        ' Runs only after the data action, for any event type, and sets button visibility from
        ' U_DocStatus: any status other than H shows the buttons, and H hides them. Both matrices
        ' are disabled in either branch, so loaded lines cannot be edited in the grid.
        If BusinessObjectInfo.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
            Dim oDBMaster As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@SJ_CROP") '主表
            Try
                oForm.Freeze(True)
                ' Focus moves to WL_XL first, since SAP Business One does not allow disabling the
                ' item that currently has focus, such as a matrix.
                oForm.Items.Item("WL_XL").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                If Trim(oDBMaster.GetValue("U_DocStatus", 0)) <> "H" Then
                    oForm.Items.Item("1").Visible = True
                    oForm.Items.Item("COPY").Visible = True
                    oForm.Items.Item("App").Visible = True
                    oForm.Items.Item("ZCCreate").Visible = True
                    oForm.Items.Item("MCount").Visible = True
                    oForm.Items.Item("Create").Visible = True
                    oForm.Items.Item("Return").Visible = True
                    oForm.Items.Item("Return").Visible = True
                    oForm.Items.Item("Batch").Visible = True
                    oForm.Items.Item("CQApp").Visible = True
                    oForm.Items.Item("Check").Visible = True
                    oForm.Items.Item("Create2").Visible = True
                    oForm.Items.Item("ZCCreate2").Visible = True
                    oForm.Items.Item("Count").Visible = True
                    oForm.Items.Item("CreateScan").Visible = True
                    oForm.Items.Item("CreateTL").Visible = True
                    oForm.Items.Item("").Visible = True
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("Mat2").Enabled = False
                Else
                    oForm.Items.Item("1").Visible = False
                    oForm.Items.Item("COPY").Visible = False
                    oForm.Items.Item("App").Visible = False
                    oForm.Items.Item("ZCCreate").Visible = False
                    oForm.Items.Item("MCount").Visible = False
                    oForm.Items.Item("Create").Visible = False
                    oForm.Items.Item("Return").Visible = False
                    oForm.Items.Item("Return").Visible = False
                    oForm.Items.Item("Batch").Visible = False
                    oForm.Items.Item("CQApp").Visible = False
                    oForm.Items.Item("Check").Visible = False
                    oForm.Items.Item("Create2").Visible = False
                    oForm.Items.Item("ZCCreate2").Visible = False
                    oForm.Items.Item("Count").Visible = False
                    oForm.Items.Item("CreateScan").Visible = False
                    oForm.Items.Item("CreateTL").Visible = False
                    oForm.Items.Item("").Visible = False
                    oForm.Items.Item("Mat1").Enabled = False
                    oForm.Items.Item("Mat2").Enabled = False
                End If
            Catch ex As Exception
            Finally
                oForm.Freeze(False)
            End Try
        End If
    End Sub
End Class
End Namespace
