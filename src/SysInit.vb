Namespace SysInit
    Public Class LinkForm_Create
        ''' <summary>
        ''' 打开链接对象的单据窗体。linkedType 为数字时是系统对象类型(17 销售订单、202 生产订单 ...),
        ''' 由客户端按类型和键值打开; 否则是插件的用户定义对象, 其窗体文件在 [@SJ_MMSAPPF](窗体对象信息)
        ''' 中按 U_ObjType 登记, 由窗体文件创建窗体(uid 带 FormCount)并按 DocNum 查找 sKey。
        ''' </summary>
        Public Shared Sub LinkForm_Create(ByVal linkedType As String, ByVal sKey As String, ByRef FormCount As Integer, ByVal SboApplication As SAPbouiCOM.Application, ByVal conn As OleDb.OleDbConnection)
            ' A numeric type, for example "17", opens the client's own form for that object with
            ' the trimmed key.
            linkedType = Trim(linkedType)
            If IsNumeric(linkedType) Then
                SboApplication.OpenForm(CInt(linkedType), linkedType, Trim(sKey))
                Exit Sub
            End If

            Dim dt As New DataTable
            ' OleDb placeholders are positional, so only the order of the parameters matters and
            ' their names do not.
            Using cmd As New OleDb.OleDbCommand("select U_FormFilesName from [@SJ_MMSAPPF] where U_ObjType = ?", conn)
                cmd.Parameters.AddWithValue("@ObjType", linkedType)
                Using da As New OleDb.OleDbDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            ' When no row is found or the file name is blank, only a status message is shown and
            ' nothing opens.
            If dt.Rows.Count = 0 OrElse Trim(dt.Rows(0)(0).ToString) = "" Then
                SboApplication.SetStatusBarMessage("对象 " & linkedType & " 没有登记窗体", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            Dim sFile As String = Trim(dt.Rows(0)(0).ToString)
            ' Only the first row is used; its file name must be the name of an embedded resource.
            ' FormCount is passed on by reference.
            PublicClass.PublicFun.FormCreate_Mgs(SboApplication, Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(sFile), Trim(sKey), FormCount, MMS.MMS_INIT.sTitleKeyName, "DocNum")
        End Sub
    End Class
End Namespace
