' Drives an SAP Business One user form for label-printing documents stored in the [@SJ_WHSC]
' header and [@SJ_WHSC1] line tables, with the lines shown in matrix Mat1. ItemEvent turns each
' line's total quantity (WHQty) and per-label quantity (Qty) into a label count (ZS) and a
' last-label remainder (QtyS). Its two print buttons check the saved lines by SQL before writing
' U_ISDY and U_DocType on the header. FormDataEvent then locks the editing and print controls
' whenever the document's ISDY status is anything but 'W'. The menu handlers reset or extend the
' matrix and stamp the date and user on new documents, and the MD5/Base64 helpers stand on their
' own.
Imports System.Reflection
Imports System.Text
Imports System.Security.Cryptography
Imports PublicClass.PublicFun
Namespace MMS
''' <summary>
''' Handlers look the form up by UID or take the active form, so no form state is kept in fields;
''' shared state lives in Form_ModuleHas, Module_FormModuleHas, SboApplication and Connection, which
''' are declared outside this class.
''' </summary>
Public Class SJ_WHSC
    Inherits BaseForm
    ''' <summary>
    ''' Setting BubbleEvent = False on a before-action event stops SAP from carrying the action on,
    ''' and each Exit Sub leaves the later checks in that branch unrun.
    ''' </summary>
    Public Overrides Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.Item(FormUID)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat1").Specific
        Dim EntryDate As Date
        Dim sboDataSource As SAPbouiCOM.DBDataSource
        Dim sql As String = ""
        Dim strDate As String = ""
        Dim sUpdateSql As String = ""
        ' Form_ModuleHas maps a form UID to the child form that DataLoad opened from it. While
        ' that entry exists, the event is blocked and the child is brought to the front, but
        ' execution still goes on into the Select Case below.
        If Form_ModuleHas.ContainsKey(pVal.FormUID) Then
            BubbleEvent = False
            SboApplication.Forms.Item(Form_ModuleHas.Item(pVal.FormUID).ToString).Select()
        End If
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
            Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                '小标签
                If ((Not pVal.BeforeAction And pVal.ItemChanged And pVal.ItemUID = "Mat1" And pVal.ColUID = "Qty") Or pVal.ColUID = "WHQty") Then
                    ' Entered after a changed Qty cell in Mat1 is validated, or on any validate of
                    ' a WHQty column whatever BeforeAction or ItemChanged is, because the Or binds
                    ' only the last test.
                    oMat = oForm.Items.Item("Mat1").Specific
                    sboDataSource = oForm.DataSources.DBDataSources.Item("@SJ_WHSC1")
                    Dim Qty As Double = 0
                    Dim zsqty As Integer = 1
                    Dim sumQty As Double = 0
                    Dim Sqty As Double = 0
                    ' WHQty is the total quantity and Qty the per-label quantity, both read as
                    ' display strings and converted to Double; a total of zero or below changes
                    ' nothing.
                    sumQty = oMat.Columns.Item("WHQty").Cells.Item(pVal.Row).Specific.String
                    If sumQty > 0 Then
                        Sqty = oMat.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String
                        ' The remainder is taken before the size check. With Sqty = 0, a Double
                        ' Mod gives NaN, but the non-zero test on the Qty cell further down keeps
                        ' that case from writing any cell.
                        Qty = sumQty Mod Sqty
                        ' A per-label quantity above the total would give no full label, so ZS is
                        ' reset to 0 and an error box is shown instead of a count.
                        If Sqty > sumQty Then
                            oMat.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = 0
                            SboApplication.MessageBox("标签数量不能大于总数量!", 1, "Ok")
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If Sqty <= sumQty Then
                            If oMat.Columns.Item("Qty").Cells.Item(pVal.Row).Specific.String <> 0 Then
                                ' The label count is the whole part of the exact quotient, so
                                ' it and the remainder from Mod above come from the same values.
                                zsqty = CInt(Math.Floor(sumQty / Sqty))
                                ' Example: total 105 and 10 per label give Mod 5 and zsqty 10, so
                                ' ZS becomes 11 labels and QtyS 5 for the short last label. A
                                ' total of 100 gives Mod 0, so ZS is 10 and QtyS 0.
                                If Qty > 0 Then
                                    Qty = (sumQty - Sqty * zsqty)
                                    oMat.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = zsqty + 1
                                    oMat.Columns.Item("QtyS").Cells.Item(pVal.Row).Specific.String = sumQty - Sqty * zsqty
                                ElseIf Qty = 0 Then
                                    oMat.Columns.Item("ZS").Cells.Item(pVal.Row).Specific.String = zsqty
                                    oMat.Columns.Item("QtyS").Cells.Item(pVal.Row).Specific.String = 0
                                End If
                            End If

                        End If

                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pVal.BeforeAction = False Then
                    ' Opens the warehouse-quantity form from the embedded resource, but only in
                    ' add mode. The two maps record parent-to-child and child-to-parent UIDs, and
                    ' the parent entry is what makes the check at the top of ItemEvent send focus
                    ' to the child.
                    If pVal.ItemUID = "DataLoad" Then
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                            Set_StatusBarMessage(SboApplication, SBOLanguage, "请在添加模式下操作!", "", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            Exit Sub
                        Else
                            Dim i As Integer
                            oForm = FormCreate(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream("MMS.选择仓库数量.xml"), FormCount)
                            Form_ModuleHas.Add(pVal.FormUID, oForm.UniqueID)
                            Module_FormModuleHas.Add(oForm.UniqueID, pVal.FormUID)
                            SboApplication.SetStatusBarMessage("正在加载数据，请稍后...！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oForm.Visible = True
                            SboApplication.SetStatusBarMessage("数据加载完成！", SAPbouiCOM.BoMessageTime.bmt_Short, False)

                        End If
                    ElseIf pVal.ItemUID = "CopyExcle" Then
                        Dim FPRows1 As DataRow()
                        '判断是否已生成
                        Dim VisRowCount As Integer
                        Dim i As Integer
                        ' A printed-status check repeated in all three buttons: a header with
                        ' U_ISDY = 'Y' asks for confirmation, and answer 2 (cancel) ends the
                        ' click. Quotes in the DocEntry text are doubled before it goes into the
                        ' SQL literal.
                        sql = "select  1 from [@SJ_WHSC] where U_ISDY='Y' and DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                        FPRows1 = Get_DataRow(sql, Connection)
                        If FPRows1.Length > 0 Then
                            If SboApplication.MessageBox("打印状态=‘是’，是否继续打印？", 2, "打印", "取消") = 2 Then
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                        End If

                        oMat = oForm.Items.Item("Mat1").Specific
                        oForm.Freeze(True)
                        ' Runs 101 times (0 to 100 inclusive) and adds one empty row per pass so
                        ' copied data has rows to go into. The same columns are made editable on
                        ' every pass, and the form stays frozen so it does not redraw after each
                        ' row.
                        For j As Integer = 0 To 100
                            SboApplication.SetStatusBarMessage("正在初始化" & j + 1 & "/100行数据,请稍等！", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            oMat.AddRow(1)
                            oMat.Columns.Item("ItemCode").Editable = True
                            oMat.Columns.Item("ItemName").Editable = True
                            oMat.Columns.Item("ZS").Editable = True
                            oMat.Columns.Item("QtyS").Editable = True
                            oMat.Columns.Item("ItemGG").Editable = True
                            oMat.Columns.Item("Unit").Editable = True
                            oMat.Columns.Item("WhsCode").Editable = True
                            oMat.Columns.Item("WhsName").Editable = True
                            oMat.Columns.Item("Batch").Editable = True
                            oMat.Columns.Item("SCardCode").Editable = True
                            oMat.Columns.Item("SCardName").Editable = True
                            oMat.Columns.Item("CardOP").Editable = True
                            oMat.Columns.Item("SCDate").Editable = True
                            oMat.Columns.Item("XH").Editable = True
                            oMat.Columns.Item("CardOP").Editable = True
                            oMat.Columns.Item("ItemCC").Editable = True
                            oMat.Columns.Item("Colour").Editable = True
                            oMat.Columns.Item("ZQ").Editable = True
                        Next
                        oForm.Freeze(False)
                        SboApplication.SetStatusBarMessage("加载完毕，可开始复制数据!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    ElseIf pVal.ItemUID = "DataPostOK" Then
                        ' Print path that tags the document with U_DocType 'A'. Checks run in this
                        ' order: printed status, OK mode, printer chosen, complete lines, matching
                        ' quantities; any failure exits before a status is written.
                        Dim userCode As String = SboApplication.Company.UserName
                        '提交
                        Dim FPRows As DataRow()
                        '判断是否已生成
                        Dim VisRowCount As Integer
                        Dim i As Integer
                        sql = "select  1 from [@SJ_WHSC] where U_ISDY='Y' and DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            If SboApplication.MessageBox("打印状态=‘是’，是否继续打印？", 2, "打印", "取消") = 2 Then
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                        End If
                        ' OK mode means the form has no pending changes, so the SQL checks below
                        ' read the same lines the user sees.
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        ' Wprint must hold a printer choice; an empty field stops the click before
                        ' any status is written.
                        If oForm.Items.Item("Wprint").Specific.String = "" Then
                            SboApplication.MessageBox("请您选择打印机，在操作打印按钮!", 1, "Ok")
                            BubbleEvent = False
                            Exit Sub
                        End If

                        '判断数据是够完整
                        sql = "select distinct t1.DocEntry from [@SJ_WHSC] t0 
                                    left join [@SJ_WHSC1] t1 on t0.DocEntry=t1.DocEntry 
									left join OITM t3 on t1.U_ItemCode=t3.ItemCode
                                    where (isnull(t1.U_ZS,0)=0 or isnull(t1.U_ItemCode,'')='')
                                    and t0.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                        ' Any line whose label count is null or 0, or whose item code is empty,
                        ' blocks printing. The OITM join adds no condition, so only those two
                        ' tests decide.
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            SboApplication.MessageBox("选择导入的物料编号不存在或者打印标签数量不能为空，请检查！", 1, "Ok")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        sql = "select t1.U_ItemCode,t1.U_Batch,t1.LineId ,U_WHQty ,t1.U_Qty ,U_ZS from [@SJ_WHSC] t0 
                                left join [@SJ_WHSC1] t1 on t0.DocEntry=t1.DocEntry 
                                where (t1.U_Qty>t1.U_WHQty  or t1.U_ZS=0)
                                and t0.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                        ' Rows where the per-label quantity exceeds the total or the label count
                        ' is 0. Only the first such row is reported, because the loop body exits
                        ' on its first pass.
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            For i = 0 To FPRows.Length - 1
                                SboApplication.MessageBox("当前行：【" & FPRows(i)!LineId & "】，物料编号：【" & FPRows(i)!U_ItemCode & "】，数量：【" & FPRows(i)!U_Qty & "】标签存在差异！", 1, "Ok")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        ElseIf FPRows.Length = 0 Then
                            ' Order matters. The first update sets every document except those in
                            ' 'W' to 'Y', this one included, and the second then sets this
                            ' document alone to 'N' with U_DocType 'A'. Run the other way round,
                            ' this document would end as 'Y'. The second update has no 'W' filter,
                            ' so it applies to a 'W' document too. Get_DataRow also runs the
                            ' updates, and the rows it returns are ignored.
                            sql = "update [@SJ_WHSC] set U_ISDY='Y' where isnull(U_ISDY,'')<>'W'"
                            FPRows = Get_DataRow(sql, Connection)
                            sUpdateSql = "update [@SJ_WHSC] set  U_ISDY='N',U_DocType='A' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                            FPRows = Get_DataRow(sUpdateSql, Connection)
                            SboApplication.MessageBox("发送打印成功！", 1, "Ok")
                            SboApplication.ActivateMenuItem("1304")
                            BubbleEvent = False
                            Exit Sub
                        End If
                        SboCompany = Nothing
                        System.GC.Collect()

                    ElseIf pVal.ItemUID = "DataBCP" Then
                        ' Uses the same gate as DataPostOK (printed prompt, OK mode, printer) but
                        ' writes U_DocType 'B'. It adds an item-prefix rule and a narrower
                        ' completeness check.
                        Dim userCode As String = SboApplication.Company.UserName
                        '提交
                        Dim FPRows As DataRow()
                        '判断是否已生成
                        sql = "select  1 from [@SJ_WHSC] where U_ISDY='Y' and DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.string, "'", "''") & "'"
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            If SboApplication.MessageBox("打印状态=‘是’，是否继续打印？", 2, "打印", "取消") = 2 Then
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            End If
                        End If
                        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SboApplication.SetStatusBarMessage("请在确定模式下操作!", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            BubbleEvent = False
                            Exit Sub
                        End If
                        If oForm.Items.Item("Wprint").Specific.String = "" Then
                            SboApplication.MessageBox("请您选择打印机，在操作打印按钮!", 1, "Ok")
                            BubbleEvent = False
                            Exit Sub
                        End If
                        sql = "select t1.U_ItemCode,t1.U_Batch,t1.LineId ,U_WHQty ,t1.U_Qty ,U_ZS from [@SJ_WHSC] t0 
                                    left join [@SJ_WHSC1] t1 on t0.DocEntry=t1.DocEntry 
                                    where left(t1.U_ItemCode, 2)<>'02'
                                    and t0.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.String, "'", "''") & "'"
                        ' One line whose item code does not start with '02' rejects the whole
                        ' document. A null item code makes the comparison null, so such lines are
                        ' not returned here.
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            SboApplication.MessageBox("请录入半成品物料，请检查！", 1, "Ok")
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        sql = "select distinct t1.DocEntry,t1.LineId,U_ItemCode from [@SJ_WHSC] t0 
                                    left join [@SJ_WHSC1] t1 on t0.DocEntry=t1.DocEntry 
									left join OITM t3 on t1.U_ItemCode=t3.ItemCode
                                    where (isnull(t1.U_ZS,0)=0 or isnull(t1.U_ItemCode,'')='')
                                    and t1.LineId not in(101,102)
                                    and t0.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.String, "'", "''") & "'"
                        ' Unlike the 'A' path, lines with LineId 101 and 102 are exempt from the
                        ' zero-count and empty-code test, and the message names the first
                        ' offending line only.
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            For i As Integer = 0 To FPRows.Length - 1
                                SboApplication.MessageBox("当前行：【" & FPRows(i)!LineId & "】，物料编号：【" & FPRows(i)!U_ItemCode & "】存在异常！", 1, "Ok")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        End If
                        sql = "select t1.U_ItemCode,t1.U_Batch,t1.LineId ,U_WHQty ,t1.U_Qty ,U_ZS from [@SJ_WHSC] t0 
                                    left join [@SJ_WHSC1] t1 on t0.DocEntry=t1.DocEntry 
                                    where (t1.U_Qty>t1.U_WHQty  or t1.U_ZS=0)
                                    and t0.DocEntry='" & Replace(oForm.Items.Item("DocEntry").Specific.String, "'", "''") & "'"
                        ' Same quantity check as the 'A' path, run after the prefix and
                        ' completeness tests, so a document reaches the status update only when
                        ' all three queries return no rows.
                        FPRows = Get_DataRow(sql, Connection)
                        If FPRows.Length > 0 Then
                            For i As Integer = 0 To FPRows.Length - 1
                                SboApplication.MessageBox("当前行：【" & FPRows(i)!LineId & "】，物料编号：【" & FPRows(i)!U_ItemCode & "】，数量：【" & FPRows(i)!U_Qty & "】标签存在差异！", 1, "Ok")
                                BubbleEvent = False
                                oForm.Freeze(False)
                                Exit Sub
                            Next
                        ElseIf FPRows.Length = 0 Then
                            ' Same two-step order as the finished-goods path: all documents except
                            ' drafts in 'W' become 'Y', then this one becomes 'N' with U_DocType 'B'.
                            ' 'B' is written only after every item code has passed the '02' prefix check.
                            sql = "update [@SJ_WHSC] set U_ISDY='Y' where isnull(U_ISDY,'')<>'W'"
                            FPRows = Get_DataRow(sql, Connection)
                            sUpdateSql = "update [@SJ_WHSC] set  U_ISDY='N',U_DocType='B' where DocEntry= '" & Replace(Trim(oForm.Items.Item("DocEntry").Specific.String), "'", "''") & "'"
                            FPRows = Get_DataRow(sUpdateSql, Connection)
                            SboApplication.MessageBox("发送打印成功！", 1, "Ok")
                            SboApplication.ActivateMenuItem("1304")
                            BubbleEvent = False
                            Exit Sub
                        End If
                        SboCompany = Nothing
                        System.GC.Collect()
                    End If
                ElseIf pVal.BeforeAction = True Then

                    ' Before SAP saves in add or update mode, Menu_Del_MatErrRow is run on Mat1
                    ' with @SJ_WHSC1 and U_ItemCode. The save is then refused when no rows remain
                    ' or the single remaining row has no item code. Each exit path unfreezes the
                    ' form, because a form left frozen stops redrawing.
                    If pVal.ItemUID = "1" And (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                        oForm.Freeze(True)
                        Menu_Del_MatErrRow("Mat1", "@SJ_WHSC1", oForm, "U_ItemCode")
                        oMat = oForm.Items.Item("Mat1").Specific
                        If oMat.VisualRowCount = 1 And oMat.Columns.Item("ItemCode").Cells.Item(1).Specific.string = "" Then
                            SboApplication.SetStatusBarMessage("请选择物料编号!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        ElseIf oMat.VisualRowCount = 0 Then
                            SboApplication.SetStatusBarMessage("不允许添加空数据!", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            BubbleEvent = False
                            oForm.Freeze(False)
                            Exit Sub
                        End If
                        oForm.Freeze(False)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_COLLAPSE_PRESSED
        End Select

    End Sub
    ''' <summary>
    ''' Returns the lowercase hex MD5 of the UTF-8 bytes, typed as Object but holding a String. Each
    ''' of the 16 digest bytes becomes two hex digits, so the text is always 32 characters; for
    ''' example, byte 10 becomes "0a" because of the x2 padding. The ByRef argument is not changed.
    ''' </summary>
    Friend Function creatMD5(ByRef strSource As String) As Object
        '将字符串strSource按UTF-8编码的字节存入meStrArray中
        Dim meStrArray() As Byte = System.Text.Encoding.UTF8.GetBytes(strSource)
        Dim md5 As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.CryptoConfig.CreateFromName("MD5")
        'md5.ComputeHash。获取对 meStrArray 计算的哈希值（计算MD5值），存入reStrArray
        Dim reStrArray() As Byte = md5.ComputeHash(meStrArray)
        '将MD5值保存至resultStr
        Dim resultStr As New StringBuilder()
        Dim len As Integer = reStrArray.Length - 1
        '按16进制输出函数.ToString("x2")
        For i As Integer = 0 To len
            resultStr.Append(reStrArray(i).ToString("x2"))
        Next
        '返回resultStr
        creatMD5 = resultStr.ToString()

        Return creatMD5
    End Function
    '加密方式①:Base64编码
    Public Function encryptBASE64(ByVal username As String, ByVal password As String) As String
        ' Joins the two values with a colon before Base64 encoding, the user:password layout used
        ' by HTTP Basic authentication. For example, "a" and "b" give "a:b" and then "YTpi". A
        ' colon inside username makes the split point ambiguous when decoding.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(username & ":" & password))
    End Function
    '加密方式②:UTF-8编码
    Public Function useUTF(ByVal value As String) As String
        ' Returns Base64 text of the UTF-8 bytes rather than the bytes themselves, so it matches
        ' encryptBASE64 without the colon join.
        Dim utf8 As Byte() = Encoding.GetEncoding("UTF-8").GetBytes(value)
        Return Convert.ToBase64String(utf8)
    End Function

    '加密方式③:MD5加密--& 加密方式④:MD5加密再传到Utf-8编码
    Public Function USEPWD(ByVal value As String, ByVal charset As String) As Byte()
        ' Returns the raw 16-byte MD5 digest of value in the named charset. An unknown charset
        ' name makes Encoding.GetEncoding throw ArgumentException. Md5Encrypt below does the same
        ' work.
        Dim md5 As New MD5CryptoServiceProvider()
        Dim t As Byte() = Encoding.GetEncoding(charset).GetBytes(value)
        Return md5.ComputeHash(t)
    End Function

    Public Function Md5EncryptToUtf8(ByVal value As String) As Byte()
        ' With the charset fixed to UTF-8, these bytes written as lowercase hex equal creatMD5's
        ' result for the same string.
        Return Md5Encrypt(value, "UTF-8")
    End Function
    Public Function Md5Encrypt(ByVal value As String, ByVal charset As String) As Byte()
        Dim md5 As New MD5CryptoServiceProvider()
        Dim t As Byte() = Encoding.GetEncoding(charset).GetBytes(value)
        Return md5.ComputeHash(t)
    End Function
    ''' <summary>
    ''' Dispatches the record menus by UID. 1282 is handled only after SAP has run it, while 1281
    ''' and the four navigation UIDs reach their helpers on both passes and the helpers test
    ''' BeforeAction themselves. Any exception goes to the status bar instead of back to SAP.
    ''' </summary>
    Public Overrides Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        Try
            If pVal.MenuUID = "1282" And pVal.BeforeAction = False Then '添加
                Menu_Add(pVal)
                ' Once the new record is set up, the header gets the date from Get_NowDate and the
                ' logged-in user name, the same values Set_FormData writes when the form first
                ' opens.
                Dim nowdate As String = Get_NowDate(Connection)
                Dim userCode As String = SboApplication.Company.UserName
                oForm.Items.Item("Date").Specific.string = nowdate
                oForm.Items.Item("User").Specific.string = userCode
            ElseIf pVal.MenuUID = "1281" Then '查找
                Menu_Find(pVal)
            ElseIf pVal.MenuUID = "1290" Or pVal.MenuUID = "1288" Or pVal.MenuUID = "1289" Or pVal.MenuUID = "1291" Then '第一条、上一条、下一条、最后一条
                Menu_Navigate(pVal)
            End If

        Catch ex As Exception
            SboApplication.SetStatusBarMessage(ex.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Private Sub Menu_Add(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.Freeze(True)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1281", True)
            Menu_Add_MatrixRest("@SJ_WHSC1", "Mat1", oForm)
            oForm.Freeze(False)
        End If
    End Sub
    Private Sub Menu_Find(ByRef pVal As SAPbouiCOM.MenuEvent)
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
            oForm.EnableMenu("1282", True)
            oForm.EnableMenu("1281", False)
        End If
    End Sub
    ''' <summary>
    ''' Re-enables Add and Find on both passes, but appends a new matrix row only after navigation,
    ''' once SAP has moved to the other record.
    ''' </summary>
    Private Sub Menu_Navigate(ByRef pVal As SAPbouiCOM.MenuEvent)
        Dim oForm As SAPbouiCOM.Form = SboApplication.Forms.ActiveForm
        oForm.EnableMenu("1282", True)
        oForm.EnableMenu("1281", True)
        If pVal.BeforeAction = False Then
            Menu_Add_MatrixNewRow("Mat1", oForm)
        End If
    End Sub

    ''' <summary>
    ''' Builds the form before SAP handles the menu. Non-super users whose Get_FormRight result is
    ''' not 'F' get a form forced into OK mode that supports only view and find, because the two afm
    ''' flags are added as a bit mask. 'F' users get every mode, and super users skip the
    ''' restriction and keep the form's own supported modes.
    ''' </summary>
    Public Sub MenuEvent_FormCreate(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean, ByVal docFormXml As String, ByVal bModule As Boolean)
        Dim UserCode As String
        Dim i, int_Count As Integer
        Dim oForm As SAPbouiCOM.Form
        If pVal.BeforeAction = True Then
            oForm = FormCreate_AddFields(SboApplication, Assembly.GetExecutingAssembly.GetManifestResourceStream(docFormXml), FormCount, Connection)
            If Check_IsSuperUser(SboApplication.Company.UserName, Connection) = False Then
                '增加的是否有权限
                If Get_FormRight("SJ_WHSC", SboApplication.Company.UserName, Connection) = "F" Then
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_All
                Else
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_View
                    oForm.SupportedModes += SAPbouiCOM.BoAutoFormMode.afm_Find
                End If
            Else
            End If

            '设置窗体数据
            Call Set_FormData(oForm)
            oForm.PaneLevel = 1

            oForm.Visible = True

        End If
    End Sub
    ''' <summary>
    ''' Resets the matrix before freezing, then fills Date and User. This runs once at creation, and
    ''' MenuEvent repeats the same two fields for each later Add.
    ''' </summary>
    Private Sub Set_FormData(ByVal oForm As SAPbouiCOM.Form)
        Dim nowdate As String = Get_NowDate(Connection)
        Dim userCode As String = SboApplication.Company.UserName
        Call Menu_Add_MatrixRest("@SJ_WHSC1", "Mat1", oForm)
        oForm.Freeze(True)
        oForm.Items.Item("Date").Specific.string = nowdate
        oForm.Items.Item("User").Specific.string = userCode
        oForm.Freeze(False)
    End Sub
    ''' <summary>
    ''' After a record loads or saves in OK or update mode, only a document whose ISDY combo shows
    ''' 'W' keeps the load, print and save buttons, date, printer, remark and matrix enabled. Any
    ''' other status locks them, including the 'N' and 'Y' written by the print buttons. Add mode is
    ''' left as it is.
    ''' </summary>
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        '设置窗体风格
        Dim oForm As SAPbouiCOM.Form

        If BusinessObjectInfo.BeforeAction = False Then
            oForm = SboApplication.Forms.Item(BusinessObjectInfo.FormUID)
            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                If oForm.Items.Item("ISDY").Specific.selected.value <> "W" Then
                    oForm.Items.Item("DataLoad").Enabled = False
                    oForm.Items.Item("Date").Enabled = False
                    oForm.Items.Item("DataPostOK").Enabled = False
                    oForm.Items.Item("DataBCP").Enabled = False
                    oForm.Items.Item("1").Enabled = False
                    oForm.Items.Item("Wprint").Enabled = False
                    oForm.Items.Item("Remark").Enabled = False
                    oForm.Items.Item("Mat1").Enabled = False
                Else
                    oForm.Items.Item("DataLoad").Enabled = True
                    oForm.Items.Item("Date").Enabled = True
                    oForm.Items.Item("DataPostOK").Enabled = True
                    oForm.Items.Item("DataBCP").Enabled = True
                    oForm.Items.Item("1").Enabled = True
                    oForm.Items.Item("Wprint").Enabled = True
                    oForm.Items.Item("Remark").Enabled = True
                    oForm.Items.Item("Mat1").Enabled = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passes the active form's DocEntry text as the layout key, so a print layout run from this
    ''' form receives the current document number.
    ''' </summary>
    Public Sub LayoutKeyInfo(ByRef BOInfo As SAPbouiCOM.LayoutKeyInfo, ByRef BubbleEvent As Boolean)
        '获取所选则单据号信息
        Dim oForm As SAPbouiCOM.Form
        oForm = SboApplication.Forms.ActiveForm
        BOInfo.LayoutKey = oForm.Items.Item("DocEntry").Specific.string
    End Sub
End Class
End Namespace
