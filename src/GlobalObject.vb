Namespace MMS
    ''' <summary>
    ''' 插件的全局状态: UI/DI 句柄、OleDb 连接、上一次查询的结果行与窗体之间的关联表。
    ''' Connection 由启动代码打开; SboCompany 由 PublicFun.SetCompany(True, app, SboCompany) 重新连接。
    ''' </summary>
    Public Module GlobalObject
        Public SboApplication As SAPbouiCOM.Application
        Public SboCompany As SAPbobsCOM.Company
        Public Connection As OleDb.OleDbConnection
        '调用方存放 PublicFun.RecordSet/Get_DataRow 返回的结果行
        Public RecordSet As DataRow()

        '父窗体UID -> 子窗体UID, 子窗体UID -> 父窗体UID
        Public Module_FormModuleHas As New Hashtable
        Public Form_ModuleHas As New Hashtable
        Public Module_FormModuleHas2 As New Hashtable
        Public Form_ModuleHas2 As New Hashtable
        '系统窗体 <-> 插件窗体
        Public SYS_Form_ModuleHas As New Hashtable
        Public SYS_Module_FormModuleHas As New Hashtable

        '窗体序号: 新窗体 UID = XML 中的 uid & "_" & FormCount
        Public FormCount As Integer
        '界面语言 (Set_MsgBox / Set_StatusBarMessage 按它选择中文或英文)
        Public SBOLanguage As String
        Public sSysUserName As String
        Public sServer As String
        Public sDatabase As String
        Public sUserName As String
        Public sUserPassword As String
        Public sDocType As String
        Public sCardCode As String
        Public IsSelectRow As Integer
        Public CurrentRow As Integer
        '为 True 时已有一个提示框在等待, 不再弹出第二个
        Public sMessage As Boolean
        Public LastinvoiceFormUID As String
        Public LastinvoiceModeFormUID As String
        '正在打开的窗体的权限代码 (启动代码在 MenuEvent_FormCreate 之前设置)
        Public DocFormTypeID As String
        Public CurrentSBOFormID As String
        Public Logger As New TraceLogger

        ''' <summary>写入 System.Diagnostics.Trace 的日志</summary>
        Public Class TraceLogger
            Public IsDebugEnabled As Boolean

            Public Sub Debug(ByVal message As String)
                If IsDebugEnabled Then Trace.WriteLine(message, "DEBUG")
            End Sub

            Public Sub Warn(ByVal message As String)
                Trace.WriteLine(message, "WARN")
            End Sub
        End Class
    End Module
End Namespace
