Imports System.Data.OleDb
Imports System.IO
Imports System.Xml

Namespace PublicClass
''' <summary>
''' 插件各窗体共用的函数: 数据查询、窗体创建、权限、提示、矩阵行处理、审批流程、主数据查找。
''' 数据走 OleDb 连接 (GlobalObject.Connection); 连接打不开时异常交给调用方处理。
''' 这里新写的 SQL 一律用参数 (?) 传值。
''' </summary>
Public Module PublicFun

#Region "数据"
    ''' <summary>执行 SQL, 结果按 sFilter (DataTable.Select 的条件) 过滤后返回</summary>
    Public Function Get_DataRow(ByVal sSql As String, ByVal conn As OleDbConnection, Optional ByVal sFilter As String = "") As DataRow()
        Dim dt As New DataTable
        Using da As New OleDbDataAdapter(sSql, conn)
            ' A timeout of 0 lets the command wait with no time limit, so long queries are not cut
            ' off. The adapter's Fill opens a closed connection and closes it again afterwards.
            da.SelectCommand.CommandTimeout = 0
            da.Fill(dt)
        End Using
        ' An empty filter returns every row in table order. A non-empty one uses DataTable
        ' expression syntax, for example "ItemCode = 'A1'". A statement with no result set leaves
        ' the table empty, so the array is empty.
        Return dt.Select(sFilter)
    End Function

    ''' <summary>查询或执行语句 (更新语句返回空数组)</summary>
    Public Function RecordSet(ByVal sSql As String, ByVal conn As OleDbConnection, Optional ByVal sFilter As String = "") As DataRow()
        ' Runs the raw SQL text through Get_DataRow, so any values must already be written into
        ' sSql. Only Query and its helpers bind values as parameters.
        Return Get_DataRow(sSql, conn, sFilter)
    End Function

    '带参数的查询: 值按顺序对应 SQL 中的 ?
    Private Function Query(ByVal sSql As String, ByVal conn As OleDbConnection, ByVal ParamArray oValues() As Object) As DataRow()
        Dim dt As New DataTable
        ' OleDb binds parameters by position, not by name, so each value in oValues fills the next
        ' "?" in order. The count and order must match the placeholders exactly.
        Using cmd As New OleDbCommand(sSql, conn), da As New OleDbDataAdapter(cmd)
            For Each oValue As Object In oValues
                ' A Nothing argument is sent as an empty string, so "where X = ?" then matches ''
                ' rather than NULL.
                cmd.Parameters.AddWithValue("?", If(oValue, ""))
            Next
            da.Fill(dt)
        End Using
        Return dt.Select()
    End Function

    '第一行第一列, 没有时为 ""
    Private Function Scalar(ByVal sSql As String, ByVal conn As OleDbConnection, ByVal ParamArray oValues() As Object) As String
        ' The ParamArray is forwarded as the array itself, so the caller's values still line up
        ' one-for-one with the placeholders.
        Dim oRows As DataRow() = Query(sSql, conn, oValues)
        ' No row and a NULL first column both give "", so callers cannot tell a missing record
        ' from a null value.
        If oRows.Length = 0 OrElse IsDBNull(oRows(0)(0)) Then Return ""
        Return oRows(0)(0).ToString
    End Function

    '表名等标识符: 加方括号
    Private Function SqlName(ByVal sName As String) As String
        ' A closing bracket inside the name is doubled so it cannot end the quoted identifier. For
        ' example, "a]b" becomes "[a]]b]" and "@SJ_X" becomes "[@SJ_X]".
        Return "[" & sName.Replace("]", "]]") & "]"
    End Function

    '其他公司数据库的前缀, "" 为当前公司
    Private Function DBName(ByVal sDB As String) As String
        ' A blank name leaves table names unqualified. "DB2" gives "[DB2].dbo.", so "OITM" becomes
        ' "[DB2].dbo.OITM".
        If Trim(sDB) = "" Then Return ""
        Return SqlName(Trim(sDB)) & ".dbo."
    End Function
#End Region

#Region "窗体"
    ''' <summary>
    ''' 由 XML 创建窗体: uid 加上 "_" &amp; FormCount (FormCount 随后加一), 给出 sTitleKeyName 时替换标题中的 "关键字标题"
    ''' </summary>
    Public Function FormCreate(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "") As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
        oXmlDoc.LoadXml(New StreamReader(FileStream).ReadToEnd)
        ' The form's uid attribute is rewritten in the XML before loading, so several copies of
        ' the same layout can be open at once.
        Dim oUid As XmlNode = oXmlDoc.SelectSingleNode("Application/forms/action/form/@uid")
        ' With uid "MRP_PRDA" and FormCount 3, the form is created as "MRP_PRDA_3". Because
        ' FormCount is ByRef, the caller's counter becomes 4 for the next form.
        Dim sFormUID As String = oUid.InnerText & "_" & FormCount
        oUid.InnerText = sFormUID
        FormCount += 1
        ' The replacement runs over the whole XML text, so every occurrence of the placeholder
        ' changes, not only the one in the title.
        If sTitleKeyName <> "" Then
            SBO_Application.LoadBatchActions(oXmlDoc.InnerXml.Replace("关键字标题", sTitleKeyName))
        Else
            SBO_Application.LoadBatchActions(oXmlDoc.InnerXml)
        End If
        ' The new form is looked up by the rewritten UID, because LoadBatchActions itself returns
        ' no form object.
        Return SBO_Application.Forms.Item(sFormUID)
    End Function

    ''' <summary>打开窗体并载入单据: 查找模式下把 sDocKey 填入 sItemUID, 按 "1" 查找, 再锁定该栏位</summary>
    Public Function FormCreate_Mgs(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByVal sDocKey As String, ByRef FormCount As Integer, Optional ByVal sTitleKeyName As String = "", Optional ByVal sItemUID As String = "DocNum") As SAPbouiCOM.Form
        Dim oForm As SAPbouiCOM.Form = FormCreate(SBO_Application, FileStream, FormCount, sTitleKeyName)
        ' The key item is enabled before it is written, because a disabled item cannot take a
        ' value.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        oForm.Items.Item(sItemUID).Enabled = True
        oForm.Items.Item(sItemUID).Specific.String = sDocKey
        ' Clicking "1" in find mode runs the search and loads the matching record. The key item is
        ' then locked so the loaded record's key cannot be edited.
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Items.Item(sItemUID).Enabled = False
        Return oForm
    End Function

    ''' <summary>打开主数据 UDO 窗体并按代码 sCode (填入 sKeyItemUID) 载入</summary>
    Public Function FormCreate_MasterUDO(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByVal sCode As String, ByRef FormCount As Integer, ByVal sKeyItemUID As String, Optional ByVal sTitleKeyName As String = "") As SAPbouiCOM.Form
        ' Same as FormCreate_Mgs, but the code goes into the caller-named key item instead of
        ' DocNum.
        Return FormCreate_Mgs(SBO_Application, FileStream, sCode, FormCount, sTitleKeyName, sKeyItemUID)
    End Function

    ''' <summary>
    ''' 创建窗体, 并把公司数据库里 sTable 的用户自定义字段 (CUFD) 中窗体尚未绑定的, 加为绑定该表的矩阵列
    ''' </summary>
    Public Function FormCreate_AddFields(ByVal SBO_Application As SAPbouiCOM.Application, ByVal FileStream As Stream, ByRef FormCount As Integer, ByVal conn As OleDbConnection, Optional ByVal sTable As String = "", Optional ByVal sTitleKeyName As String = "") As SAPbouiCOM.Form
        ' An empty table name skips the XML scan and the database query entirely.
        If sTable = "" Then Return FormCreate(SBO_Application, FileStream, FormCount, sTitleKeyName)
        Dim oXmlDoc As New XmlDocument
        oXmlDoc.LoadXml(New StreamReader(FileStream).ReadToEnd)
        Dim oColumns As XmlNode = Nothing
        Dim oAliases As New List(Of String)
        ' Every column bound to sTable adds its alias to the list. oColumns (databind → column →
        ' columns) ends up as the container of the last matching column, and that is where new
        ' columns are appended.
        For Each oBind As XmlElement In oXmlDoc.SelectNodes("//column/databind")
            If oBind.GetAttribute("table") = sTable Then
                oColumns = oBind.ParentNode.ParentNode
                oAliases.Add(oBind.GetAttribute("alias"))
            End If
        Next
        ' If no column is bound to sTable, no fields are added, though the XML is still
        ' re-serialized below.
        If Not oColumns Is Nothing Then
            ' CUFD stores AliasID without the "U_" prefix. The prefix is added so it can be
            ' compared with the aliases already bound in the layout.
            For Each oRow As DataRow In Query("select AliasID, Descr from CUFD where TableID = ?", conn, sTable)
                Dim sAlias As String = "U_" & oRow(0).ToString
                ' Fields that already have a bound column are skipped. New ones become editable,
                ' visible, 80-wide columns titled with the field description and bound to the same
                ' table and alias.
                If Not oAliases.Contains(sAlias) Then
                    Dim oCol As XmlElement = oXmlDoc.CreateElement("column")
                    oCol.SetAttribute("uid", sAlias)
                    oCol.SetAttribute("type", "16")
                    oCol.SetAttribute("title", oRow(1).ToString)
                    oCol.SetAttribute("editable", "1")
                    oCol.SetAttribute("visible", "1")
                    oCol.SetAttribute("width", "80")
                    Dim oBind As XmlElement = oXmlDoc.CreateElement("databind")
                    oBind.SetAttribute("databound", "1")
                    oBind.SetAttribute("table", sTable)
                    oBind.SetAttribute("alias", sAlias)
                    oCol.AppendChild(oBind)
                    oColumns.AppendChild(oCol)
                End If
            Next
        End If
        ' The edited XML is re-encoded as UTF-8 into a memory stream, so FormCreate reads it
        ' exactly as it reads an embedded resource.
        Return FormCreate(SBO_Application, New MemoryStream(Text.Encoding.UTF8.GetBytes(oXmlDoc.OuterXml)), FormCount, sTitleKeyName)
    End Function

    ''' <summary>由嵌入的布局资源 docFormXml 创建窗体</summary>
    Public Function Get_FormCreate(ByVal SBO_Application As SAPbouiCOM.Application, ByVal docFormXml As String, ByRef FormCount As Integer, ByVal conn As OleDbConnection) As SAPbouiCOM.Form
        ' The table argument is always "", so this only loads the named resource with the global
        ' title key and never adds UDF columns.
        Return FormCreate_AddFields(SBO_Application, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, conn, "", MMS.MMS_INIT.sTitleKeyName)
    End Function

    ''' <summary>
    ''' 链接箭头: 对象在 [@SJ_MMSAPPL] 登记为定制窗体 (U_FormType = 'B') 时由插件打开其窗体并按关键字段 (U_Type, 默认 DocNum)
    ''' 载入 sKey, 取消客户端的处理并返回 "U"; 其他对象交给客户端, 返回 ""
    ''' </summary>
    Public Function Open_ItemLinkedButton(ByVal SBO_Application As SAPbouiCOM.Application, ByVal sObjType As String, ByVal sKey As String, ByRef BubbleEvent As Boolean, ByRef FormCount As Integer, ByVal conn As OleDbConnection) As String
        ' Blank or numeric object types return "" without touching BubbleEvent, so the client
        ' opens those links itself.
        If Trim(sObjType) = "" OrElse IsNumeric(sObjType) Then Return ""
        Dim oRows As DataRow() = Query("select U_FormFilesName, isnull(U_Type,'') from [@SJ_MMSAPPL] where U_ObjCode = ? and U_FormType = 'B'", conn, Trim(sObjType))
        ' Objects not registered as type 'B' in [@SJ_MMSAPPL] are likewise left to the client.
        If oRows.Length = 0 Then Return ""
        ' Setting BubbleEvent to False cancels the client's own link handling before the add-on
        ' form opens.
        BubbleEvent = False
        Dim sKeyItem As String = Trim(oRows(0)(1).ToString)
        ' The first column names the embedded layout resource. A blank U_Type falls back to DocNum
        ' as the key item.
        FormCreate_Mgs(SBO_Application, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Trim(oRows(0)(0).ToString)), sKey, FormCount, MMS.MMS_INIT.sTitleKeyName, If(sKeyItem = "", "DocNum", sKeyItem))
        Return "U"
    End Function

    ''' <summary>网格中标题与 [@SJ_MMSAPPL].Name 相同的列, 设为链接到该行的对象 (U_ObjCode)</summary>
    Public Sub Set_GirdLinkedButtom(ByVal oGrid As SAPbouiCOM.Grid, ByVal conn As OleDbConnection)
        ' The mapping is read once before the loops. When several rows share a caption, the last
        ' one wins for that column.
        Dim oRows As DataRow() = Query("select Name, U_ObjCode from [@SJ_MMSAPPL] where isnull(U_ObjCode,'') <> ''", conn)
        For i As Integer = 0 To oGrid.Columns.Count - 1
            For Each oRow As DataRow In oRows
                ' Captions are compared exactly, so the grid title must equal [@SJ_MMSAPPL].Name
                ' character for character.
                If oGrid.Columns.Item(i).TitleObject.Caption = oRow(0).ToString Then oGrid.Columns.Item(i).LinkedObjectType = oRow(1).ToString
            Next
        Next
    End Sub

    ''' <summary>网格行头显示行号 1..n</summary>
    Public Sub Set_GridRowNO(ByVal oGrid As SAPbouiCOM.Grid)
        For i As Integer = 0 To oGrid.Rows.Count - 1
            ' Grid rows are 0-based but the labels start at 1, so row 0 shows "1".
            oGrid.RowHeaders.SetText(i, CStr(i + 1))
        Next
    End Sub

    ''' <summary>用户自定义字段菜单 (6913): 字段已在插件窗体上, 侧边的自定义字段窗体隐藏</summary>
    Public Sub Hide_UFormItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form)
        ' An empty UDFFormUID means no side form is open, so there is nothing to hide.
        If oForm.UDFFormUID <> "" Then SBO_Application.Forms.Item(oForm.UDFFormUID).Visible = False
    End Sub

    ''' <summary>系统管理员打开的窗体可用全部模式</summary>
    Public Sub SetAdministration(ByVal oForm As SAPbouiCOM.Form, ByVal conn As OleDbConnection)
        ' Non-super users keep whatever modes the form already had.
        If Check_IsSuperUser(MMS.GlobalObject.SboApplication.Company.UserName, conn) Then oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
    End Sub
#End Region

#Region "权限与提示"
    ''' <summary>OUSR.SUPERUSER = 'Y'</summary>
    Public Function Check_IsSuperUser(ByVal sUserCode As String, ByVal conn As OleDbConnection) As Boolean
        ' An unknown user code yields "", which compares unequal to "Y" and so gives False.
        Return Scalar("select SUPERUSER from OUSR where USER_CODE = ?", conn, sUserCode) = "Y"
    End Function

    ''' <summary>用户对权限代码 sFormCode 的授权 (USR3.Permission: F 完全, R 只读, N 无); 未授权为 "N"</summary>
    Public Function Get_FormRight(ByVal sFormCode As String, ByVal sUserCode As String, ByVal conn As OleDbConnection) As String
        ' The user code is mapped to USERID through OUSR because USR3 links permissions by user
        ' number. A missing permission row becomes "N".
        Dim sRight As String = Scalar("select t0.Permission from USR3 t0 inner join OUSR t1 on t1.USERID = t0.UserLink where t1.USER_CODE = ? and t0.PermId = ?", conn, sUserCode, sFormCode)
        Return If(sRight = "", "N", sRight)
    End Function

    '界面语言为英文时用英文提示
    Private Function IsEnglish(ByVal sLanguage As String) As Boolean
        ' Any language string containing "English" in any case counts. Nothing or any other
        ' language falls back to Chinese.
        Return sLanguage IsNot Nothing AndAlso sLanguage.IndexOf("English", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>按界面语言弹出两键提示框, 选第一个按钮时返回 True</summary>
    Public Function Set_MsgBox(ByVal SBO_Application As SAPbouiCOM.Application, ByVal sLanguage As String, ByVal sMsgCN As String, ByVal sMsgEN As String,
                               ByVal sBtn1CN As String, ByVal sBtn2CN As String, ByVal sBtn1EN As String, ByVal sBtn2EN As String, Optional ByVal iDefaultBtn As Integer = 1) As Boolean
        ' MessageBox returns the 1-based index of the pressed button, so only the first button
        ' gives True. The third button is left blank.
        If IsEnglish(sLanguage) Then Return SBO_Application.MessageBox(sMsgEN, iDefaultBtn, sBtn1EN, sBtn2EN, "") = 1
        Return SBO_Application.MessageBox(sMsgCN, iDefaultBtn, sBtn1CN, sBtn2CN, "") = 1
    End Function

    ''' <summary>按界面语言显示状态栏消息 (无英文时用中文)</summary>
    Public Sub Set_StatusBarMessage(ByVal SBO_Application As SAPbouiCOM.Application, ByVal sLanguage As String, ByVal sMsgCN As String, Optional ByVal sMsgEN As String = "",
                                    Optional ByVal iTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal bError As Boolean = True)
        ' English is used only when the UI language matches and an English text was supplied;
        ' otherwise the Chinese text is shown.
        SBO_Application.SetStatusBarMessage(If(IsEnglish(sLanguage) AndAlso sMsgEN <> "", sMsgEN, sMsgCN), iTime, bError)
    End Sub
#End Region

#Region "栏位"
    ''' <summary>选择列表选中的第 iRow 行的 sColumn 值 (未选择时出错)</summary>
    Public Function Get_CHOOSE_FROM_LIST_Value(ByVal oForm As SAPbouiCOM.Form, ByVal pVal As SAPbouiCOM.ItemEvent, ByVal sColumn As String, Optional ByVal iRow As Integer = 0) As String
        ' The event is reached late-bound through Object, so SelectedObjects is resolved at
        ' runtime on the event object rather than through the ItemEvent interface.
        Dim oDataTable As SAPbouiCOM.DataTable = CObj(pVal).SelectedObjects
        Return Convert.ToString(oDataTable.GetValue(sColumn, iRow))
    End Function

    ''' <summary>
    ''' 给 (可能锁定的) 栏位赋值: 日期写成 yyyyMMdd, 整数 0 为今天; 焦点移到 sFocusItem 后恢复栏位原来的可用状态
    ''' </summary>
    Public Sub Set_ItemValue(ByVal sItemUID As String, ByVal oForm As SAPbouiCOM.Form, ByVal oValue As Object, Optional ByVal sFocusItem As String = "WL_XL")
        Dim oItem As SAPbouiCOM.Item = oForm.Items.Item(sItemUID)
        Dim bEnabled As Boolean = oItem.Enabled
        ' A Date is written as yyyyMMdd. An Integer 0 becomes today's local date in the same
        ' format. Any other value, including a Long 0 or Integer 5, is written as its string form.
        If TypeOf oValue Is Date Then
            oValue = CDate(oValue).ToString("yyyyMMdd")
        ElseIf TypeOf oValue Is Integer AndAlso CInt(oValue) = 0 Then
            oValue = Today.ToString("yyyyMMdd")
        End If
        ' The item is enabled temporarily, since a disabled item cannot be written.
        oItem.Enabled = True
        oItem.Specific.String = CStr(oValue)
        ' Focus leaves the item before its old Enabled state is restored, so an item that was
        ' disabled can be disabled again.
        If sFocusItem <> "" Then oForm.Items.Item(sFocusItem).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' The item ends with its original Enabled state, so calling this never unlocks a field
        ' permanently.
        oItem.Enabled = bEnabled
    End Sub

    ''' <summary>把值写入表头数据源 sTable 的 sAlias (第 0 行); 给出 sFocusItem 时先把焦点移过去</summary>
    Public Sub Set_ItemValue_DBS(ByVal sAlias As String, ByVal oForm As SAPbouiCOM.Form, ByVal oValue As Object, ByVal sTable As String, Optional ByVal sFocusItem As String = "")
        If sFocusItem <> "" Then oForm.Items.Item(sFocusItem).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' Writing the data source bypasses the item's Enabled state. Row 0 is the header record,
        ' and Nothing is written as "".
        oForm.DataSources.DBDataSources.Item(sTable).SetValue(sAlias, 0, CStr(oValue))
    End Sub

    ''' <summary>数据库服务器的当前日期 yyyyMMdd</summary>
    Public Function Get_NowDate(ByVal conn As OleDbConnection) As String
        ' Uses the database server's clock, not the client's. Style 112 gives eight digits
        ' yyyymmdd.
        Return Scalar("select convert(char(8), getdate(), 112)", conn)
    End Function

    ''' <summary>数据库服务器的当前时间 HHmm</summary>
    Public Function Get_NowTime(ByVal conn As OleDbConnection) As String
        ' Style 108 gives hh:mi:ss; the first five characters are kept and the colon removed, so
        ' "14:05" becomes "1405".
        Return Scalar("select replace(convert(char(5), getdate(), 108), ':', '')", conn)
    End Function

    ''' <summary>本机当前时间 HHmm</summary>
    Public Function Get_Hour_Min() As String
        ' Uses the local machine's clock, which can differ from Get_NowTime on the server.
        Return Now.ToString("HHmm")
    End Function

    ''' <summary>下拉框: 清空原有选项, 加入查询结果 (第一列值, 第二列描述); sDefault 为非空文本时选中该值</summary>
    Public Sub Set_ComboxValue(ByVal sSql As String, ByVal oForm As SAPbouiCOM.Form, ByVal sItemUID As String, ByVal conn As OleDbConnection, Optional ByVal sDefault As Object = "")
        Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item(sItemUID).Specific
        ' Index 0 is removed repeatedly until no values remain, which avoids index shifts.
        Do While oCombo.ValidValues.Count > 0
            oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Loop
        ' A blank SQL only clears the combo. Each result row must have at least two columns:
        ' value, then description.
        If Trim(sSql) <> "" Then
            For Each oRow As DataRow In RecordSet(sSql, conn)
                oCombo.ValidValues.Add(oRow(0).ToString, oRow(1).ToString)
            Next
        End If
        ' Because sDefault is typed Object, a non-string default such as an Integer is ignored and
        ' nothing is selected.
        If TypeOf sDefault Is String AndAlso sDefault <> "" Then oCombo.Select(sDefault, SAPbouiCOM.BoSearchKey.psk_ByValue)
    End Sub
#End Region

#Region "矩阵"
    ''' <summary>最后一行的 sColUID 已填写 (不等于 sEmpty) 或矩阵无行时, 在末尾加一行空行</summary>
    Public Sub Menu_Add_MatrixRow(ByVal sTable As String, ByVal sMatrixUID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sColUID As String, Optional ByVal sEmpty As String = "")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        ' Matrix rows are 1-based, so RowCount is the last row. If that row's key column still
        ' equals sEmpty, no row is added, so repeated calls never stack blank rows.
        If oMatrix.RowCount > 0 AndAlso Trim(oMatrix.Columns.Item(sColUID).Cells.Item(oMatrix.RowCount).Specific.String) = sEmpty Then Exit Sub
        If sTable = "" Then oMatrix.AddRow(1) : Exit Sub '未给数据源的调用只加矩阵行
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTable)
        ' Flushing first copies typed-in edits into the data source, so LoadFromDataSource does
        ' not overwrite them. InsertRecord at Size appends at the end.
        oMatrix.FlushToDataSource()
        oDBDS.InsertRecord(oDBDS.Size)
        oMatrix.LoadFromDataSource()
    End Sub

    ''' <summary>清空矩阵与其数据源, 留一行空行</summary>
    Public Sub Menu_Add_MatrixRest(ByVal sTable As String, ByVal sMatrixUID As String, ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTable)
        ' Both the matrix and its data source are cleared. InsertRecord(0) then leaves exactly one
        ' empty record, which the reload shows as one blank row.
        oMatrix.Clear()
        oDBDS.Clear()
        oDBDS.InsertRecord(0)
        oMatrix.LoadFromDataSource()
    End Sub

    ''' <summary>给 (空) 矩阵加一行</summary>
    Public Sub Menu_Add_MatrixNewRow(ByVal sMatrixUID As String, ByVal oForm As SAPbouiCOM.Form)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        oMatrix.AddRow(1)
        ' Flushing makes the data source gain the new row too, so later reloads keep it.
        oMatrix.FlushToDataSource()
    End Sub

    ''' <summary>删除关键列等于 sKeyValue (及 sKeyCode2 等于 sKeyValue2) 的数据行, 从后往前; 全部删去时留一行空行</summary>
    Public Sub Menu_Del_MatErrRow(ByVal sMatrixUID As String, ByVal sTable As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As Object = "", Optional ByVal sKeyCode2 As Object = "", Optional ByVal sKeyValue2 As Object = "")
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTable)
        ' Edits are flushed first so the key comparison sees what the user typed.
        oMatrix.FlushToDataSource()
        ' Walking from the end keeps RemoveRecord from shifting indexes not yet visited. With keys
        ' A, B, A and sKeyValue "A", indexes 2 then 0 are removed, leaving B.
        For i As Integer = oDBDS.Size - 1 To 0 Step -1
            If oDBDS.GetValue(sKeyCode, i) = sKeyValue Then
                ' An empty sKeyCode2 means only the first key is tested. Otherwise both keys must
                ' match for the record to be removed.
                If sKeyCode2 = "" OrElse oDBDS.GetValue(sKeyCode2, i) = sKeyValue2 Then oDBDS.RemoveRecord(i)
            End If
        Next
        oMatrix.LoadFromDataSource()
        ' If every record was removed, one blank row is added and flushed so the matrix never
        ' stays empty.
        If oMatrix.RowCount = 0 Then oMatrix.AddRow(1) : oMatrix.FlushToDataSource()
    End Sub

    ''' <summary>
    ''' 删行之后: 去掉末尾关键列等于 sKeyValue 的记录 (至少留一条), 末尾保持一行空行; 非添加模式转为更新模式
    ''' </summary>
    Public Sub Menu_Del_MatRow(ByVal sTable As String, ByVal sMatrixUID As String, ByVal oForm As SAPbouiCOM.Form, ByVal sKeyCode As String, Optional ByVal sKeyValue As String = "", Optional ByVal sKeyCode2 As String = "", Optional ByVal sKeyValue2 As String = "")
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTable)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        oMatrix.FlushToDataSource()
        ' A single record is never removed. With more than one, trailing records whose key equals
        ' sKeyValue are dropped until one remains or the last key differs.
        If oDBDS.Size > 1 Then
            Do
                ' With keys X, Y, "", "" and sKeyValue "", index 3 and then index 2 go, and the
                ' loop stops at Y.
                If oDBDS.GetValue(sKeyCode, oDBDS.Size - 1) = sKeyValue Then oDBDS.RemoveRecord(oDBDS.Size - 1)
            Loop Until oDBDS.Size = 1 Or oDBDS.GetValue(sKeyCode, oDBDS.Size - 1) <> sKeyValue
        End If
        oMatrix.LoadFromDataSource()
        If oMatrix.RowCount = 0 Then
            oMatrix.AddRow(1)
            oMatrix.FlushToDataSource()
        ElseIf oDBDS.GetValue(sKeyCode, oDBDS.Size - 1) <> "" Then
            oDBDS.InsertRecord(oDBDS.Size)
        End If
        oMatrix.LoadFromDataSource()
        ' Add mode is kept. Any other mode switches to update mode, so the removal is saved by the
        ' "1" button.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
    End Sub

    ''' <summary>选中矩阵的第 iRow 行</summary>
    Public Sub Item_Click_MatrixRow(ByVal sMatrixUID As String, ByVal oForm As SAPbouiCOM.Form, ByVal iRow As Integer)
        Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(sMatrixUID).Specific
        ' The second argument selects the row and the third turns off multi-select, so any other
        ' selected row is deselected.
        oMatrix.SelectRow(iRow, True, False)
    End Sub
#End Region

#Region "DI 连接"
    ''' <summary>
    ''' 公司对象未连接时新建并连接客户端当前的公司, 服务器与账户取全局的连接设置 (sServer, sUserName, sUserPassword);
    ''' 连接失败时抛出异常 (bShowError 时先在状态栏显示)
    ''' </summary>
    Public Sub SetCompany(ByVal bShowError As Boolean, ByVal SBO_Application As SAPbouiCOM.Application, ByRef oCompany As SAPbobsCOM.Company)
        ' An already connected company is reused. Otherwise the ByRef variable is replaced with a
        ' new Company object.
        If Not oCompany Is Nothing AndAlso oCompany.Connected Then Exit Sub
        oCompany = New SAPbobsCOM.Company
        oCompany.Server = MMS.GlobalObject.sServer
        ' The DI company is the database the UI client is currently logged into. The server type
        ' and language are fixed below.
        oCompany.CompanyDB = SBO_Application.Company.DatabaseName
        oCompany.DbUserName = MMS.GlobalObject.sUserName
        oCompany.DbPassword = MMS.GlobalObject.sUserPassword
        oCompany.UserName = MMS.GlobalObject.sUserName
        oCompany.Password = MMS.GlobalObject.sUserPassword
        oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016
        oCompany.language = SAPbobsCOM.BoSuppLangs.ln_Chinese
        ' Connect returns 0 on success. GetLastError fills the code and message through its ByRef
        ' arguments.
        If oCompany.Connect() <> 0 Then
            Dim iErrCode As Integer, sErrMsg As String = ""
            oCompany.GetLastError(iErrCode, sErrMsg)
            If bShowError Then SBO_Application.SetStatusBarMessage("DI 连接失败: " & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' The exception is thrown whether or not the message was shown, so callers must catch
            ' it.
            Throw New Exception("DI 连接失败: " & sErrMsg)
        End If
    End Sub
#End Region

#Region "审批"
    ' 单据状态 U_Status: N 计划, Z 审批中, R 拒绝, Y 已批准。审批记录 SJ_MMSAPPS (每单一条当前状态) 与日志 SJ_MMSAPPSLOGO,
    ' BaseStatus: 待审批 → (各级) → 待确认 (制单人确认) → 已结算; 拒绝时为 拒绝 / 已拒绝。
    Private Const APPS_COLS As String = "AppDoc,CrtDate,ObjType,BaseEntry,BaseStatus,AppUser,AppLevel,CrtUser,TempleCode,TempleName,Memo,AppDsc,IsOpen"

    '审批按钮: 只显示 sShow 中的 (窗体上没有的按钮跳过)
    Private Sub Set_AppButtons(ByVal oForm As SAPbouiCOM.Form, ByVal ParamArray sShow() As String)
        ' Every button not listed in sShow is hidden, so calling with no names hides all five.
        ' Items missing from a form throw, and that error is swallowed.
        For Each sUID As String In {"APSend", "Approve", "REJ", "Approve2", "Cancel"}
            Try
                oForm.Items.Item(sUID).Visible = Array.IndexOf(sShow, sUID) >= 0
            Catch ex As Exception
            End Try
        Next
    End Sub

    '模板 sTemple 中 sLevel 之后第一个生效的级别; sAPUser 为该级的审批人 "A,B,"。U_APType Y 生效, N 时条件 SQL ($=单号) 返回 true 才生效
    Private Function Get_NextAPLevel(ByVal oForm As SAPbouiCOM.Form, ByVal sTemple As String, ByVal sLevel As String, ByVal conn As OleDbConnection, ByRef sAPUser As String) As String
        Dim sNext As String = ""
        sAPUser = ""
        ' Rows come sorted by level above sLevel. An empty sLevel is passed on start so the first
        ' level can be found.
        For Each oRow As DataRow In Query("select isnull(t2.U_AUcode,''), t2.U_APLevel, t2.U_APType, isnull(t2.U_APSQL,'') from [@SJ_MMSAPPR] t1 inner join [@SJ_MMSAPPR1] t2 on t1.DocEntry = t2.DocEntry " &
                                          " where t1.DocEntry = ? and t2.U_AUcode <> '' and t2.U_APLevel > ? order by t2.U_APLevel", conn, sTemple, sLevel)
            ' Once a valid level is chosen, the first row of a higher level ends the scan, so only
            ' one level's approvers are gathered.
            If sNext <> "" AndAlso oRow(1).ToString <> sNext Then Exit For
            Dim bValid As Boolean = oRow(2).ToString = "Y"
            ' A type 'N' row counts only if its condition SQL, with "$" replaced by DocNum,
            ' returns "true" (any case) in the first column of its first row.
            If oRow(2).ToString = "N" Then
                Dim oResult As DataRow() = RecordSet(oRow(3).ToString.Replace("$", oForm.Items.Item("DocNum").Specific.String), conn)
                bValid = oResult.Length > 0 AndAlso oResult(0)(0).ToString.ToLower = "true"
            End If
            ' Invalid rows are skipped without fixing the level, so if every row of a level fails,
            ' the next level is tried. For rows (A,1,Y), (B,1,N false), (C,1,Y), (D,2,Y), the
            ' result is level "1" with users "A,C,".
            If bValid Then
                sNext = oRow(1).ToString
                sAPUser &= oRow(0).ToString & ","
            End If
        Next
        Return sNext
    End Function

    '当前单据处于 sBaseStatus 的审批记录 (AppDoc, TempleCode, CrtUser, AppUser); 没有时 Nothing
    Private Function Get_AppDoc(ByVal oForm As SAPbouiCOM.Form, ByVal sBaseStatus As String, ByVal conn As OleDbConnection) As DataRow
        ' Takes the newest record (highest AppDoc) for this form type and DocNum in the given
        ' status. Callers read its columns by index: 0 AppDoc, 1 TempleCode, 2 CrtUser, 3 AppUser.
        Dim oRows As DataRow() = Query("select top 1 AppDoc, TempleCode, CrtUser, AppUser from [SJ_MMSAPPS] where ObjType = ? and BaseEntry = ? and BaseStatus = ? order by AppDoc desc",
                                       conn, oForm.TypeEx, oForm.Items.Item("DocNum").Specific.String, sBaseStatus)
        Return If(oRows.Length > 0, oRows(0), Nothing)
    End Function

    '在更新模式下按 "1" 保存单据
    Private Sub Save_Form(ByVal oForm As SAPbouiCOM.Form)
        ' Forcing update mode makes the "1" click save the values written into the data source,
        ' including U_Status.
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
    End Sub

    ''' <summary>
    ''' 送审: 计划单 (N) 按制单人 (User) 所在的有效模板取第一级审批人, 写审批记录与日志, 单据转审批中 (Z) 并保存;
    ''' 被拒绝的单 (R) 重新送给拒绝的那一级。送出时返回 True
    ''' </summary>
    Public Function APP_APSendItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String, ByVal conn As OleDbConnection) As Boolean
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTableName)
        Dim sDocNum As String = oForm.Items.Item("DocNum").Specific.String
        ' Only statuses N and R can be sent; every other status returns False with no change.
        Select Case Trim(oDBDS.GetValue("U_Status", 0))
            Case "N"
                Dim sUser As String = Trim(oForm.Items.Item("User").Specific.String)
                ' The template must be active, made for this form type, and list the document's
                ' creator in [@SJ_MMSAPPR2].
                Dim oTemplate As DataRow() = Query("select top 1 t1.DocEntry, t1.U_AppName from [@SJ_MMSAPPR] t1 inner join [@SJ_MMSAPPR2] t2 on t1.DocEntry = t2.DocEntry " &
                                                 " where isnull(t1.U_Active,'') = 'Y' and t1.U_FormType = ? and t2.U_AUcode = ?", conn, oForm.TypeEx, sUser)
                If oTemplate.Length = 0 Then
                    SBO_Application.SetStatusBarMessage("当前单据没有有效的审批模板!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Return False
                End If
                Dim sAPUser As String = ""
                Dim sLevel As String = Get_NextAPLevel(oForm, oTemplate(0)(0).ToString, "", conn, sAPUser)
                ' With no reachable approver, only the final-confirm button is shown and the
                ' status stays unchanged.
                If sLevel = "" Then
                    SBO_Application.MessageBox("当前单据无法追踪到审批人员，单据可以直接审批!", 1, "确定", "", "")
                    Set_AppButtons(oForm, "Approve2")
                    Return False
                End If
                ' One batch numbers the new record as max(AppDoc) + 1 (41 becomes 42), inserts it
                ' as pending, and copies it into the log. The parameters fill ObjType, BaseEntry,
                ' AppUser, AppLevel, CrtUser, TempleCode, TempleName and AppDsc in that order.
                Query("declare @MaxID int select @MaxID = isnull(max(AppDoc),0) + 1 from [SJ_MMSAPPS] " &
                      " insert into [SJ_MMSAPPS](" & APPS_COLS & ") values(@MaxID, getdate(), ?, ?, N'待审批', ?, ?, ?, ?, ?, '', ?, 'N') " &
                      " insert into [SJ_MMSAPPSLOGO](" & APPS_COLS & ") select " & APPS_COLS & " from [SJ_MMSAPPS] where AppDoc = @MaxID",
                      conn, oForm.TypeEx, sDocNum, sAPUser, sLevel, sUser, oTemplate(0)(0), oTemplate(0)(1), oForm.Title & "-审批")
                ' The current approvers and level are also kept on the document, where Is_Approver
                ' and App_ApproveItem read them.
                oDBDS.SetValue("U_APUser", 0, sAPUser)
                oDBDS.SetValue("U_APLevel", 0, sLevel)
            ' A resend leaves U_APUser and U_APLevel as they were, so the document returns to the
            ' level that rejected it.
            Case "R"
                Dim oApp As DataRow = Get_AppDoc(oForm, "拒绝", conn)
                If Not oApp Is Nothing Then
                    ' The creator's rejection log row is settled, the approvers' rejected rows go
                    ' back to pending, and the record itself returns to pending.
                    Query("update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算(已重发审批)' where AppDoc = ? and AppUser = CrtUser and BaseStatus = N'拒绝' " &
                          " update [SJ_MMSAPPSLOGO] set BaseStatus = N'待审批' where AppDoc = ? and BaseStatus = N'已拒绝' " &
                          " update [SJ_MMSAPPS] set BaseStatus = N'待审批' where AppDoc = ?", conn, oApp(0), oApp(0), oApp(0))
                End If
            Case Else
                Return False
        End Select
        ' The status is set before Save_Form, so the save writes Z. All approval buttons are
        ' hidden even when no rejected record was found.
        oDBDS.SetValue("U_Status", 0, "Z")
        Set_AppButtons(oForm)
        Save_Form(oForm)
        SBO_Application.SetStatusBarMessage("单据已触发审批流程!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Return True
    End Function

    '当前用户是否为审批中单据 (Z) 本级的审批人
    Private Function Is_Approver(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oDBDS As SAPbouiCOM.DBDataSource) As Boolean
        ' The stored list ends with a comma, so Split yields a trailing empty entry. The user name
        ' must match one entry exactly.
        If Trim(oDBDS.GetValue("U_Status", 0)) = "Z" AndAlso Array.IndexOf(Trim(oDBDS.GetValue("U_APUser", 0)).Split(","c), SBO_Application.Company.UserName) >= 0 Then Return True
        SBO_Application.SetStatusBarMessage("您不是当前单据的审批人!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        Return False
    End Function

    ''' <summary>
    ''' 审批通过: 本级日志记为已审批 (sRemark 为意见); 有下一级时转给下一级, 否则转制单人确认 (待确认)。单据随后保存
    ''' </summary>
    Public Sub App_ApproveItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String, ByVal conn As OleDbConnection, Optional ByVal sRemark As String = "")
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTableName)
        If Not Is_Approver(SBO_Application, oDBDS) Then Exit Sub
        Dim oApp As DataRow = Get_AppDoc(oForm, "待审批", conn)
        If oApp Is Nothing Then
            SBO_Application.SetStatusBarMessage("未找到待审批记录!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If
        ' Every pending log row of this record is marked approved with the remark, not only the
        ' current user's row.
        Query("update [SJ_MMSAPPSLOGO] set BaseStatus = N'已审批', Memo = ? where AppDoc = ? and BaseStatus = N'待审批'", conn, sRemark, oApp(0))
        Dim sAPUser As String = ""
        ' The search starts after the level stored on the document, so a level is never approved
        ' twice.
        Dim sLevel As String = Get_NextAPLevel(oForm, oApp(1).ToString, Trim(oDBDS.GetValue("U_APLevel", 0)), conn, sAPUser)
        If sLevel <> "" Then
            Query("update [SJ_MMSAPPS] set AppUser = ?, AppLevel = ? where AppDoc = ?", conn, sAPUser, sLevel, oApp(0))
            oDBDS.SetValue("U_APUser", 0, sAPUser)
            oDBDS.SetValue("U_APLevel", 0, sLevel)
        Else
            ' With no further level, the record awaits the creator's confirmation and AppUser
            ' becomes CrtUser. The document stays in status Z.
            Query("update [SJ_MMSAPPS] set BaseStatus = N'待确认', AppUser = CrtUser where AppDoc = ?", conn, oApp(0))
            oDBDS.SetValue("U_APUser", 0, oApp(2).ToString)
        End If
        ' A new log row copies the record's updated status and approvers, so the log shows the
        ' next step: the next approvers, or the creator's confirmation.
        Query("insert into [SJ_MMSAPPSLOGO](" & APPS_COLS & ") select AppDoc,getdate(),ObjType,BaseEntry,BaseStatus,AppUser,AppLevel,CrtUser,TempleCode,TempleName,'',AppDsc,'N' from [SJ_MMSAPPS] where AppDoc = ?", conn, oApp(0))
        Set_AppButtons(oForm)
        Save_Form(oForm)
        SBO_Application.SetStatusBarMessage(If(sLevel <> "", "已审批，单据转下一级审批!", "审批完成，等待制单人确认!"), SAPbouiCOM.BoMessageTime.bmt_Short, False)
    End Sub

    ''' <summary>拒绝: 审批记录记为拒绝, 本级日志已拒绝, 给制单人写一条拒绝日志; 单据转 R 并保存</summary>
    Public Sub APP_REJItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String, ByVal conn As OleDbConnection)
        Dim oDBDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(sTableName)
        If Not Is_Approver(SBO_Application, oDBDS) Then Exit Sub
        Dim oApp As DataRow = Get_AppDoc(oForm, "待审批", conn)
        If Not oApp Is Nothing Then
            ' The record becomes rejected, pending log rows become the rejected-log status, and a
            ' log row addressed to the creator is added. The R branch of APP_APSendItem later
            ' settles that row.
            Query("update [SJ_MMSAPPS] set BaseStatus = N'拒绝' where AppDoc = ? " &
                  " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已拒绝' where AppDoc = ? and BaseStatus = N'待审批' " &
                  " insert into [SJ_MMSAPPSLOGO](" & APPS_COLS & ") select AppDoc,getdate(),ObjType,BaseEntry,BaseStatus,CrtUser,AppLevel,CrtUser,TempleCode,TempleName,'',AppDsc,'N' from [SJ_MMSAPPS] where AppDoc = ?",
                  conn, oApp(0), oApp(0), oApp(0))
        End If
        ' The document is set to R and saved even when no pending record is found.
        oDBDS.SetValue("U_Status", 0, "R")
        Set_AppButtons(oForm)
        Save_Form(oForm)
        SBO_Application.SetStatusBarMessage("单据已拒绝!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
    End Sub

    ''' <summary>最终确认 (审批记录已由 Last_Approve 等结算): 单据转已批准 (Y) 并保存</summary>
    Public Sub App_LastAPPItem(ByVal SBO_Application As SAPbouiCOM.Application, ByVal oForm As SAPbouiCOM.Form, ByVal sTableName As String, ByVal conn As OleDbConnection)
        ' Only the document status changes here; the approval records are updated by Last_Approve.
        oForm.DataSources.DBDataSources.Item(sTableName).SetValue("U_Status", 0, "Y")
        Set_AppButtons(oForm)
        Save_Form(oForm)
        SBO_Application.SetStatusBarMessage("单据已审批!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
    End Sub

    ''' <summary>制单人确认: 单据待确认的审批记录及该用户待确认的日志转为已结算 (sRemark 非空时记为意见)</summary>
    Public Sub Last_Approve(ByVal sObjType As String, ByVal sDocNum As String, ByVal sUser As String, ByVal sRemark As String, ByVal conn As OleDbConnection)
        ' Both the record awaiting confirmation and this user's log rows awaiting confirmation
        ' become settled. An empty remark keeps the existing Memo, which is why sRemark is passed
        ' twice.
        Query("update [SJ_MMSAPPS] set BaseStatus = N'已结算' where ObjType = ? and BaseEntry = ? and BaseStatus = N'待确认' " &
              " update [SJ_MMSAPPSLOGO] set BaseStatus = N'已结算', Memo = case when ? = '' then Memo else ? end where ObjType = ? and BaseEntry = ? and AppUser = ? and BaseStatus = N'待确认'",
              conn, sObjType, sDocNum, sRemark, sRemark, sObjType, sDocNum, sUser)
    End Sub

    ''' <summary>单据 sDocNum 给用户 sUser 的审批消息标为已读 (IsOpen = Y), 不再提醒</summary>
    Public Sub Set_INFM(ByVal sObjType As String, ByVal sDocNum As String, ByVal sUser As String, ByVal conn As OleDbConnection)
        ' Rows whose IsOpen is NULL count as unread and are marked too.
        Query("update [SJ_MMSAPPSLOGO] set IsOpen = 'Y' where BaseEntry = ? and AppUser = ? and isnull(IsOpen,'N') = 'N'", conn, sDocNum, sUser)
    End Sub

    ''' <summary>
    ''' 按单据状态与当前用户设审批按钮: N/R 制单人可送审 (R 还可取消), Z 本级审批人可审批/拒绝, 待确认时制单人可确认,
    ''' Y 制单人可取消。返回单据栏位是否可编辑 (N/R 的制单人)
    ''' </summary>
    Public Function App_Approve_SetItemStatus(ByVal sUser As String, ByVal oForm As SAPbouiCOM.Form, ByVal conn As OleDbConnection) As Boolean
        ' The creator check compares the trimmed User field with sUser exactly.
        Dim bCreator As Boolean = Trim(oForm.Items.Item("User").Specific.String) = sUser
        Select Case Trim(oForm.Items.Item("Status").Specific.Selected.Value)
            Case "N"
                If bCreator Then Set_AppButtons(oForm, "APSend") Else Set_AppButtons(oForm)
                Return bCreator
            Case "R"
                If bCreator Then Set_AppButtons(oForm, "APSend", "Cancel") Else Set_AppButtons(oForm)
                Return bCreator
            ' Buttons are hidden first, so users who are not named on the newest record see none.
            Case "Z"
                Set_AppButtons(oForm)
                Dim oRows As DataRow() = Query("select top 1 BaseStatus, AppUser from [SJ_MMSAPPS] where ObjType = ? and BaseEntry = ? order by AppDoc desc",
                                               conn, oForm.TypeEx, oForm.Items.Item("DocNum").Specific.String)
                ' The newest record's AppUser list decides which buttons appear: confirm when
                ' awaiting the creator, approve or reject while pending.
                If oRows.Length > 0 AndAlso Array.IndexOf(oRows(0)(1).ToString.Split(","c), sUser) >= 0 Then
                    If oRows(0)(0).ToString = "待确认" Then Set_AppButtons(oForm, "Approve2")
                    If oRows(0)(0).ToString = "待审批" Then Set_AppButtons(oForm, "Approve", "REJ")
                End If
            Case "Y"
                If bCreator Then Set_AppButtons(oForm, "Cancel") Else Set_AppButtons(oForm)
            Case Else
                Set_AppButtons(oForm)
        End Select
        ' Only N and R return early with bCreator. Every other status ends here with False, which
        ' keeps the fields locked.
        Return False
    End Function

    ''' <summary>
    ''' 网格 sGridUID 显示单据的审批日志
    ''' </summary>
    Public Sub App_View(ByVal sObjType As String, ByVal sDocNum As String, ByVal sGridUID As String, ByVal oForm As SAPbouiCOM.Form, ByVal conn As OleDbConnection)
        ' The SQL aliases become the grid headers. Rows are ordered by record and then date, so
        ' each record's steps read top to bottom.
        Dim oRows As DataRow() = Query("select AppDoc [审批单号], CrtDate [日期], AppLevel [审批级别], AppUser [审批人], BaseStatus [状态], Memo [意见], CrtUser [制单人] " &
                                       " from [SJ_MMSAPPSLOGO] where ObjType = ? and BaseEntry = ? order by AppDoc, CrtDate", conn, sObjType, Trim(sDocNum))
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item(sGridUID).Specific
        ' The table is created once per grid as "DT_" plus its UID and reused on later calls.
        If oGrid.DataTable Is Nothing Then oGrid.DataTable = oForm.DataSources.DataTables.Add("DT_" & sGridUID)
        ' Clear removes both columns and rows, so the seven columns can be added again on every
        ' call.
        oGrid.DataTable.Clear()
        For Each sCol As String In New String() {"审批单号", "日期", "审批级别", "审批人", "状态", "意见", "制单人"}
            ' All columns are text, and values are copied through ToString, so dates appear in
            ' their string form.
            oGrid.DataTable.Columns.Add(sCol, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
        Next
        For i As Integer = 0 To oRows.Length - 1
            oGrid.DataTable.Rows.Add()
            ' The seven column indexes j = 0..6 match the seven selected fields in order.
            For j As Integer = 0 To 6
                oGrid.DataTable.SetValue(j, i, oRows(i)(j).ToString)
            Next
        Next
        oGrid.AutoResizeColumns()
    End Sub
#End Region

#Region "查找"
    ''' <summary>业务伙伴名称</summary>
    Public Function Get_CardName(ByVal sCardCode As String, ByVal conn As OleDbConnection) As String
        ' Like the other lookups here, a missing code returns "".
        Return Scalar("select CardName from OCRD where CardCode = ?", conn, sCardCode)
    End Function

    ''' <summary>物料名称</summary>
    Public Function Get_ItemName(ByVal sItemCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select ItemName from OITM where ItemCode = ?", conn, sItemCode)
    End Function

    ''' <summary>物料库存单位</summary>
    Public Function Get_ItemUnit(ByVal sItemCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select InvntryUom from OITM where ItemCode = ?", conn, sItemCode)
    End Function

    ''' <summary>物料默认仓库</summary>
    Public Function Get_ItemDefWhsCode(ByVal sItemCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select DfltWH from OITM where ItemCode = ?", conn, sItemCode)
    End Function

    ''' <summary>物料参与 MRP (OITM.U_IsMrp = 'A', 默认 'B' 不参与)</summary>
    Public Function Get_ItemIsMRP(ByVal sItemCode As String, ByVal conn As OleDbConnection) As Boolean
        ' A NULL flag counts as 'B', so only an explicit 'A' gives True.
        Return Scalar("select isnull(U_IsMrp,'B') from OITM where ItemCode = ?", conn, sItemCode) = "A"
    End Function

    ''' <summary>用户名称 (OUSR.U_NAME)</summary>
    Public Function Get_UserName(ByVal sUserCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select U_NAME from OUSR where USER_CODE = ?", conn, sUserCode)
    End Function

    ''' <summary>用户内部编号 (OUSR.USERID)</summary>
    Public Function Get_UserID(ByVal sUserCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select USERID from OUSR where USER_CODE = ?", conn, sUserCode)
    End Function

    ''' <summary>单据表 sTable 中单号 sDocNum 的 DocEntry, 没有时 0</summary>
    Public Function Get_DocEntryByDocNum(ByVal sTable As String, ByVal sDocNum As String, ByVal conn As OleDbConnection) As Integer
        ' The table name is bracketed by SqlName. Val("") is 0, so a missing document returns 0.
        Return Val(Scalar("select DocEntry from " & SqlName(sTable) & " where DocNum = ?", conn, sDocNum))
    End Function

    ''' <summary>表 sTable 的列 sField 的最大值 (空表为 0)</summary>
    Public Function Get_MaxEntry(ByVal sTable As String, ByVal sField As String, ByVal conn As OleDbConnection) As Integer
        ' Both the column and the table are bracketed. isnull makes an empty table give 0.
        Return Val(Scalar("select isnull(max(" & SqlName(sField) & "),0) from " & SqlName(sTable), conn))
    End Function

    ''' <summary>对象 sObjectCode 默认序列已用到的单号 (NNM1.NextNumber - 1)</summary>
    Public Function Get_MaxNum(ByVal sObjectCode As String, ByVal conn As OleDbConnection) As Integer
        ' Only the object's default series is read. NextNumber 101 returns 100, and a missing
        ' object returns 0.
        Return Val(Scalar("select t1.NextNumber - 1 from ONNM t0 inner join NNM1 t1 on t1.ObjectCode = t0.ObjectCode and t1.Series = t0.DfltSeries where t0.ObjectCode = ?", conn, sObjectCode))
    End Function

    ''' <summary>产品最新的已批准 BOM 版本</summary>
    Public Function Get_BOMLastVer(ByVal sPrdCode As String, ByVal conn As OleDbConnection) As String
        Return Scalar("select top 1 U_BOMCode from [@SJ_MMSBOMC] where U_PrdCode = ? and U_Status = 'Y' order by U_Date desc", conn, sPrdCode)
    End Function

    ''' <summary>销售订单 (单号 sDocNum) 第 sLineNum 行的行总计</summary>
    Public Function Get_RDR1LineTotal(ByVal sDocNum As String, ByVal sLineNum As String, ByVal conn As OleDbConnection) As Double
        ' A missing document or line gives an empty string, which Val turns into 0.
        Return Val(Scalar("select t1.LineTotal from ORDR t0 inner join RDR1 t1 on t1.DocEntry = t0.DocEntry where t0.DocNum = ? and t1.LineNum = ?", conn, sDocNum, sLineNum))
    End Function

    ''' <summary>公司数据库 sDB ("" 为当前公司) 中物料的默认仓库</summary>
    Public Function Get_DefaultWarehouse(ByVal sItemCode As String, Optional ByVal sDB As String = "") As String
        ' Queries the global connection rather than a parameter, prefixed with the other company's
        ' database when sDB is given.
        Return Scalar("select DfltWH from " & DBName(sDB) & "OITM where ItemCode = ?", MMS.GlobalObject.Connection, sItemCode)
    End Function

    ''' <summary>建议过期日期: 基准日 (给出批次时为该批次的过期日) 加物料的保质天数 U_WarPeriod</summary>
    Public Function Get_SuggestExpDateByItemBatch(ByVal sItemCode As String, ByVal dBaseDate As Date, ByVal sBatch As String) As Date
        Dim conn As OleDbConnection = MMS.GlobalObject.Connection
        If sBatch <> "" Then
            Dim sExpDate As String = Scalar("select ExpDate from OBTN where ItemCode = ? and DistNumber = ?", conn, sItemCode, sBatch)
            ' A batch with a stored expiry replaces the base date; an unknown batch keeps the
            ' caller's date.
            If sExpDate <> "" Then dBaseDate = CDate(sExpDate)
        End If
        ' The time of day is dropped before the days are added, so a base date plus 30 days lands
        ' on midnight. A missing item adds 0 days.
        Return dBaseDate.Date.AddDays(Val(Scalar("select isnull(U_WarPeriod,0) from OITM where ItemCode = ?", conn, sItemCode)))
    End Function
#End Region

#Region "仓库与批次"
    ''' <summary>物料按批次管理 (OITM.ManBtchNum = 'Y')</summary>
    Public Function Item_IsManBtchNum(ByVal sItemCode As String, Optional ByVal sDB As String = "") As Boolean
        ' Only 'Y' counts, so an unknown item reads as not batch-managed.
        Return Scalar("select ManBtchNum from " & DBName(sDB) & "OITM where ItemCode = ?", MMS.GlobalObject.Connection, sItemCode) = "Y"
    End Function

    ''' <summary>仓库启用了库位 (OWHS.BinActivat = 'Y')</summary>
    Public Function If_WarehouseBinActivat(ByVal sWhsCode As String, Optional ByVal sDB As String = "") As Boolean
        Return Scalar("select BinActivat from " & DBName(sDB) & "OWHS where WhsCode = ?", MMS.GlobalObject.Connection, sWhsCode) = "Y"
    End Function

    ''' <summary>库位代码对应的 OBIN.AbsEntry, 没有时 0</summary>
    Public Function Get_BinAbsEntryByLocation(ByVal sLocation As String, Optional ByVal sDB As String = "") As Integer
        ' Val turns a missing bin into 0.
        Return Val(Scalar("select AbsEntry from " & DBName(sDB) & "OBIN where BinCode = ?", MMS.GlobalObject.Connection, sLocation))
    End Function

    ''' <summary>新批次号: 日期 (sDate, 默认今天 yyyyMMdd) & "-" & 三位流水, 接该物料当天已有的最大流水; 非批次物料为 ""</summary>
    Public Function Get_BathByItemCode(ByVal sItemCode As String, Optional ByVal sDate As String = "", Optional ByVal sDB As String = "") As String
        If Not Item_IsManBtchNum(sItemCode, sDB) Then Return ""
        If sDate = "" Then sDate = Today.ToString("yyyyMMdd")
        ' The like pattern limits the search to batches of that date. max picks the highest
        ' suffix, because every suffix is zero-padded to three digits.
        Dim sLast As String = Scalar("select max(DistNumber) from " & DBName(sDB) & "OBTN where ItemCode = ? and DistNumber like ?", MMS.GlobalObject.Connection, sItemCode, sDate & "-%")
        ' The suffix starts after the eight date characters and the dash. "...-007" gives 7 + 1,
        ' which becomes "008"; with no batch yet, Val("") is 0 and the result ends in "001".
        Return sDate & "-" & (Val(Mid(sLast, sDate.Length + 2)) + 1).ToString("000")
    End Function

    ''' <summary>物料在仓库中最近入的库位代码 (OIBQ), 没有时 ""</summary>
    Public Function Get_LastBinLocation(ByVal sWhsCode As String, ByVal sItemCode As String, Optional ByVal sDB As String = "") As String
        ' The newest OIBQ entry (highest AbsEntry) for that warehouse and item decides the bin.
        Return Scalar("select top 1 t1.BinCode from " & DBName(sDB) & "OIBQ t0 inner join " & DBName(sDB) & "OBIN t1 on t1.AbsEntry = t0.BinAbs where t0.WhsCode = ? and t0.ItemCode = ? order by t0.AbsEntry desc",
                      MMS.GlobalObject.Connection, sWhsCode, sItemCode)
    End Function

    ''' <summary>常规设置 [@SJ_MMSNSET] 中类别为 sType 的仓库 (U_WhsCode + 类别字母: T 待检、M MRB、S 废品、D 发料、B 备货)</summary>
    Public Function Get_WarehouseCode(ByVal sType As String, Optional ByVal sDB As String = "") As String
        ' sType is joined into a column name, so only a single letter is accepted; anything else
        ' throws before any query runs. "T" reads column U_WhsCodeT.
        If Not Text.RegularExpressions.Regex.IsMatch(sType, "^[A-Za-z]$") Then Throw New ArgumentException("仓库类别无效: " & sType)
        ' The settings are read from the record with DocEntry 1, and a NULL column gives "".
        Return Scalar("select isnull(U_WhsCode" & sType & ",'') from " & DBName(sDB) & "[@SJ_MMSNSET] where DocEntry = 1", MMS.GlobalObject.Connection)
    End Function
#End Region

End Module
End Namespace
